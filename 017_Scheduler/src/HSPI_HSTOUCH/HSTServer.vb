' Runs a TCP server that accepts client connections, keeps each one in a synchronized table keyed
' by a running number, and passes every line a client sends on to HandleRcvCommandQ. The
' constructor first reads settings from hspi_HSTouch.ini, writing a default file if there is none.
' It then starts a listener thread when the server is enabled, sets up camera access, and finally
' starts a single event thread. Callers hand events to EventQueueAddEvent, which queues them and
' wakes the event thread, and that thread processes them one at a time in arrival order. Accepting
' runs as an asynchronous chain in which each callback re-arms BeginAcceptTcpClient, and Shutdown
' tells clients to close, disconnects them, stops the listener and aborts both threads.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO

Namespace HSPI_HSTOUCH
<System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)> _
Partial Friend Class HSTServer

    ''' <summary>
    ''' Holds the Object() parameter arrays added by EventQueueAddEvent, wrapped by
    ''' Queue.Synchronized so that callers and the event thread can share it.
    ''' </summary>
    Public EventQueue As Queue
    Protected EventThread As Thread
    ''' <summary>
    ''' Keys are the integer ConnectionKey taken from ConnectionKeyNum. Enumeration and multi-step
    ''' changes lock SyncRoot, because the synchronized wrapper guards only single calls.
    ''' </summary>
    Public ClientTable As Hashtable 'list of active connections

    Public Const MAX_CONNECTIONS As Integer = 5
    Protected Listener As TcpListener
    Protected ListenerThread As Thread 'listens for and accepts new connections

    'one time initialization of stuff when the program is loaded
    Friend Sub New()

        ' Both collections are created before any thread starts, so no thread can see them as
        ' Nothing.
        EventQueue = Queue.Synchronized(New Queue)
        ClientTable = Hashtable.Synchronized(New Hashtable)

        Try
            ' The default file is written only when none exists, and a failed write is ignored.
            ' The reads below pass their own default values either way.
            If System.IO.File.Exists(FixPath(gExePath & "\Config\hspi_HSTouch.ini")) = False Then
                Dim data As String = "[Settings]" & vbCrLf &
                                    "Debug=False" & vbCrLf &
                                    "DebugToFile=False" & vbCrLf &
                                    "weatherapikey=" & vbCrLf
                Try
                    System.IO.File.WriteAllText(FixPath(gExePath & "\Config\hspi_HSTouch.ini"), data)
                Catch ex As Exception
                End Try

            End If
            gHSTouchPlug = New PluginHolder With {.obj_ref = New HSTouchHSPI, .PluginName = IFACE_NAME}
            ' These strings are converted to Boolean implicitly, so text other than True or False
            ' throws. That jumps to the outer Catch and skips the rest of startup, including both
            ' threads.
            gHSTouchEnabled = Trim(GetSettingWithFile("", "Settings", "gHSTouchEnabled", "True", "hspi_HSTouch.ini"))
            gDebugHSTouch = Trim(GetSettingWithFile("", "Settings", "gDebugHSTouch", "False", "hspi_HSTouch.ini"))
            weatherapikey = GetSettingWithFile("", "Settings", "weatherapikey", "", "hspi_HSTouch.ini")
            speakeruser = GetSettingWithFile("", "Settings", "speakeruser", "default", "hspi_HSTouch.ini")
            speakerpass = GetSettingWithFile("", "Settings", "speakerpass", "default", "hspi_HSTouch.ini")
            ' The stored value is hex-decoded and then decrypted. Each step replaces speakerpass
            ' only when it yields non-empty text, so a value that fails to decode keeps the raw
            ' stored text.
            If speakerpass <> "" Then
                Dim spkr_pass As String = DecodeHex(speakerpass, Nothing)
                If spkr_pass <> "" Then
                    spkr_pass = CryptoAPI.DecryptData(spkr_pass, CRYPTO_PW, "", "")
                    If spkr_pass <> "" Then
                        speakerpass = spkr_pass
                    End If
                End If
            End If
            screenpasscode = GetSettingWithFile("", "Settings", "screenpasscode", "", "hspi_HSTouch.ini")
            hres = GetSettingWithFile("", "Settings", "hres", "320", "hspi_HSTouch.ini")
            vres = GetSettingWithFile("", "Settings", "vres", "240", "hspi_HSTouch.ini")
            gFoscamDiscover = GetSettingWithFile("", "Settings", "gFoscamDiscover", "True", "hspi_HSTouch.ini")
            ' Convert.ToInt32 throws on non-numeric text, which also lands in the outer Catch and
            ' skips the rest of startup.
            gFrameRate = Convert.ToInt32(GetSettingWithFile("", "Settings", "gFrameRate", "10", "hspi_HSTouch.ini"))
            ' Values above 30 and exactly 0 become 10. For example, 45 becomes 10 and 15 stays 15,
            ' while negative values pass through unchanged.
            If gFrameRate > 30 Or gFrameRate = 0 Then
                gFrameRate = 10
            End If
            If gHSTouchEnabled Then
                ListenerThread = New Thread(AddressOf ConnectionListener)
                ListenerThread.Name = "Connection Listener Thread"
                ListenerThread.Start()
            Else
                ' A disabled server also forces camera discovery off, whatever the stored
                ' gFoscamDiscover setting says.
                gFoscamDiscover = False
            End If
            FoscamAccess = New FoscamFinder
            If gFoscamDiscover Then FoscamAccess.init()
            ManualCameraAccess = New ManualCamera
            ManualCameraAccess.LoadCameras()
            If gHSTouchEnabled Then
                Get_Music_Plugs()
                WriteMon("Startup", "HStouch server started, waiting for clients to connect.", "", 0, "HomeSeer", 0, True)
            Else
                WriteMon("Startup", "HStouch server not started since it is disabled in setup.", "", 0, "HomeSeer", 0, True)
            End If



            ' The event thread starts even when the server is disabled, so queued events are still
            ' drained.
            EventThread = New Thread(AddressOf EventThreadProc)
            EventThread.Name = "HSTouch Event Handler"
            EventThread.Start()
        Catch ex As Exception
            WriteMon("HSTouch", "Error initializing: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

    End Sub

    Public FoscamAccess As FoscamFinder
    Public ManualCameraAccess As ManualCamera

    'this subroutine acts to queue up the event handler so that 
    'events can be passed on to connected clients.
    Dim AREV_EVentQueue As New AutoResetEvent(False)

    ''' <summary>
    ''' Setting the event after enqueuing wakes an idle event thread at once, instead of leaving it
    ''' until its 200 ms wait runs out.
    ''' </summary>
    Public Sub EventQueueAddEvent(ByVal parms() As Object)

        EventQueue.Enqueue(parms)
        AREV_EVentQueue.Set()

    End Sub

    ''' <summary>
    ''' Checking Count and then calling Dequeue works because this thread is the only consumer. When
    ''' the queue is idle, gStartShutdown is checked at least every 200 ms; when it is busy, the
    ''' flag is checked after each event.
    ''' </summary>
    Private Sub EventThreadProc()

        Try
            Do
                If EventQueue.Count > 0 Then
                    Dim o As Object()
                    o = EventQueue.Dequeue
                    ' An exception from one event is logged and the loop goes on with the next.
                    Try
                        HSEventReal(o)
                    Catch ex As Exception
                        WriteDebug("Error processing Event: " & ex.Message)
                    End Try
                Else
                    AREV_EVentQueue.WaitOne(200)
                End If
            Loop Until gStartShutdown = True
        Catch ex As Exception
            WriteDebug("Error processing Event, thread exiting: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The loop runs again only when starting the listener fails while no shutdown is under way.
    ''' Once listening starts, the thread ends, because later accepts are driven by DoAcceptClient
    ''' callbacks.
    ''' </summary>
    Protected Sub ConnectionListener()
        Dim PortNumber As Integer
        Do
            Try
                Try
                    ' A failed read leaves PortNumber at its previous value, which is 0 on the
                    ' first pass, and the check below turns 0 into PORT_NUM (10200).
                    PortNumber = GetSettingWithFile("", "Settings", "PortNumber", PORT_NUM.ToString, "hspi_HSTouch.ini")
                Catch ex As Exception
                End Try
                If PortNumber = 0 Then
                    PortNumber = PORT_NUM
                End If
                Listener = New TcpListener(ListenAddress(), PortNumber)
                Listener.ExclusiveAddressUse = False
                Listener.Start()
                ' This starts the accept chain: each DoAcceptClient call re-arms the accept for
                ' the next client.
                Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, Nothing)
                WriteMon("HSTouch Server", "Server started on port " & PortNumber.ToString, "", 0, "HomeSeer", 0, True)
            Catch ex As Exception
                If gStartShutdown = False And ShutdownInProgress = False Then
                    WriteMon("HSTouch Server Error", "Exception in client listener: " & ex.Message & " restarting...", "", 0, "HomeSeer", 0, True)
                    Continue Do
                End If
            End Try
            Exit Do
        Loop

    End Sub

    ''' <summary>
    ''' If EndAcceptTcpClient throws, the accept is re-armed while a listener still exists, and the
    ''' method then returns because ClientSock is Nothing.
    ''' </summary>
    Private Sub DoAcceptClient(ByVal result As IAsyncResult)

        Dim ClientSock As TcpClient = Nothing
        Dim conn As ClientConnection = Nothing

        Try
            ' Shutdown sets Listener to Nothing, so a callback fired by Listener.Stop returns here
            ' without re-arming.
            If Listener Is Nothing Then
                Return
            End If
            ClientSock = Listener.EndAcceptTcpClient(result)
        Catch ex As Exception
            Try
                If Listener IsNot Nothing Then
                    Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, Nothing)
                End If
            Catch ex2 As Exception
            End Try
        End Try

        If ClientSock Is Nothing Then
            Return
        End If

        ' This purge flags any entry whose remote address and port match the new socket, then
        ' removes every flagged entry. Removing an entry invalidates the enumerator, so GoTo again
        ' restarts the scan. The loop ends when a full scan removes nothing or when any exception
        ' occurs.
        While True
            SyncLock ClientTable.SyncRoot
                Try
                    Dim myenum As IDictionaryEnumerator = ClientTable.GetEnumerator()
                    While myenum.MoveNext
                        Dim entry As DictionaryEntry = myenum.Current
                        Dim ThisClient As ClientConnection = CType(entry.Value, ClientConnection)
                        Dim tAddress As IPAddress = CType(ClientSock.Client.RemoteEndPoint, System.Net.IPEndPoint).Address
                        Dim tport As Integer = CType(ClientSock.Client.RemoteEndPoint, System.Net.IPEndPoint).Port
                        If ThisClient.RemoteIPAddress.ToString = tAddress.ToString And ThisClient.RemotePort = tport Then
                            ThisClient.ReadyToRemove = True
                        End If
                        If ThisClient.ReadyToRemove Then
                            Try
                                WriteDebug("Removing dead connection: " & ThisClient.ConnectionKey.ToString)
                                ClientTable.Remove(ThisClient.ConnectionKey)
                            Catch ex As Exception
                                ' If Remove throws, purging stops instead of looping forever on
                                ' the same entry.
                                Exit While
                            End Try
                            GoTo again
                        End If
                    End While
                    Exit While
                Catch ex As Exception
                    Exit While
                End Try
            End SyncLock
again:
        End While

        Try
            conn = New ClientConnection(ClientSock)
            WriteMon("HSTouch Server", "Opening connection from:" & conn.RemoteIPAddress.ToString & "/" & conn.RemotePort.ToString, "", 0, "HomeSeer", 0, True)
            SyncLock ClientTable.SyncRoot
                Try
                    ' Keys are assigned from the counter under SyncRoot so that two callbacks
                    ' cannot take the same number. If Add fails, the entry is removed and the add
                    ' is retried once with the next number; for example, a failure at key 7
                    ' retries with key 8.
                    conn.ConnectionKey = ConnectionKeyNum
                    ConnectionKeyNum += 1
                    WriteDebug("Adding client " & conn.RemoteIPAddress.ToString & " to client table with key " & conn.ConnectionKey.ToString)
                    ClientTable.Add(conn.ConnectionKey, conn)
                Catch ex As Exception
                    WriteDebug("Error adding client to client table: " & ex.Message)
                    Try
                        ClientTable.Remove(conn.ConnectionKey)
                    Catch ex2 As Exception
                    End Try
                    Try
                        conn.ConnectionKey = ConnectionKeyNum
                        ConnectionKeyNum += 1
                        ClientTable.Add(conn.ConnectionKey, conn)
                    Catch ex2 As Exception
                        WriteMon("HSTouch Server Error", "Client at " & conn.RemoteIPAddress.ToString & "/" & conn.RemotePort.ToString & " could not be added: " & ex2.Message, "", 0, "HomeSeer", 0, True)
                    End Try
                End Try

            End SyncLock


            ' OnLineDisconnected removes these same handlers and flags the connection, so it is
            ' dropped from ClientTable by the purge when the next client is accepted.
            AddHandler conn.LineReceived, AddressOf OnLineReceived
            AddHandler conn.LineDisconnected, AddressOf OnLineDisconnected
        Catch ex As Exception
        End Try

        Try
            ' The accept is re-armed before ReadData is called, so the next client can be accepted
            ' however ReadData proceeds. If the connection could not be built, conn is Nothing and
            ' the empty Catch absorbs the failed call.
            Listener.BeginAcceptTcpClient(AddressOf DoAcceptClient, conn)
            conn.ReadData()
        Catch ex As Exception
        End Try

    End Sub

    Private ShutdownInProgress As Boolean
    ''' <summary>
    ''' The steps run in this order: notify clients, disconnect them, stop the listener, clear it so
    ''' pending callbacks return, signal RcvCommandTrigger, abort both threads, then shut down
    ''' camera discovery. Each step has its own Try so that one failure does not skip the rest.
    ''' </summary>
    Friend Sub Shutdown()
        WriteMon("HSTouch Server", "HSTouch is shutting down", "", 0, "HomeSeer", 0, True)
        ' While this flag is set, ConnectionListener does not retry a failed start.
        ShutdownInProgress = True
        Try
            'send termination notification to all clients
            SendToClients("CLOSE|" & Chr(2))
        Catch ex As Exception
        End Try

        Try
            'disconnect all clients
            DisconnectAllClients()
        Catch ex As Exception
        End Try

        Try
            'close the main listener
            Listener.Stop()
        Catch ex As Exception
        End Try
        Try
            Listener = Nothing
            ' Set releases one thread waiting on RcvCommandTrigger.
            RcvCommandTrigger.Set()
        Catch ex As Exception
        End Try

        Try
            'kill the listener thread
            If ListenerThread IsNot Nothing Then
                ListenerThread.Abort()
                ListenerThread = Nothing
            End If
        Catch ex As Exception

        End Try

        Try
            'kill the event thread
            If EventThread IsNot Nothing Then
                EventThread.Abort()
                EventThread = Nothing
            End If
        Catch ex As Exception

        End Try
        Try
            'kill the various timers
            If FoscamAccess IsNot Nothing Then
                FoscamAccess.Shutdown()
            End If
        Catch ex As Exception

        End Try
        ' The flag is cleared at the end so that a later listener start can again retry on errors.
        ShutdownInProgress = False
        WriteMon("HSTouch Server", "HSTouch is shutdown down", "", 0, "HomeSeer", 0, True)
    End Sub

    ''' <summary>
    ''' Two minutes in milliseconds: 2 * 60 * 1000 = 120000.
    ''' </summary>
    Public Const THERM_UPDATE_TIME As Integer = 2 * 60 * 1000

    Private fnum As Integer

    Private last_speech_text As String = ""
    Public last_speech_file As String = ""

    Private client_tag As Integer = 1
    Private image_num As Integer
    Private ThermCommandLock As New Object

    Private LastDeviceChangeData As String = ""

    Protected Const PORT_NUM As Integer = 10200

    Protected RcvCommandTrigger As New System.Threading.AutoResetEvent(False)

    ''' <summary>
    ''' Disconnecting does not remove the client from ClientTable. The speaker is released, both
    ''' handlers are detached, and ReadyToRemove is set so the next accept's purge drops the entry.
    ''' </summary>
    Protected Sub OnLineDisconnected(ByRef UserConn As ClientConnection)
        Console.WriteLine("Client disconnected IP: " & UserConn.RemoteIPAddress.ToString)
        Try
            If UserConn.Speaker IsNot Nothing Then
                UserConn.Speaker.Disconnect()
                UserConn.Speaker = Nothing
            End If
        Catch ex As Exception
        End Try
        Try
            RemoveHandler UserConn.LineReceived, AddressOf OnLineReceived
            RemoveHandler UserConn.LineDisconnected, AddressOf OnLineDisconnected
            Dim myaddress As String = UserConn.ConnectionID.Address.ToString
            UserConn.ReadyToRemove = True
            If gStartShutdown = False Then
                ' A name of the form "a : b" is rewritten as "a:b" and logged as client a named b,
                ' and any text after a second colon is dropped. For example, " Tab : Kitchen :x"
                ' becomes "Tab:Kitchen".
                If UserConn.Name.Trim.Contains(":") Then
                    Dim parts() As String = Split(UserConn.Name.Trim, ":")
                    UserConn.Name = parts(0).Trim & ":" & parts(1).Trim
                    WriteMon("HSTouch Server", "Client " & parts(0).Trim & " named " & parts(1).Trim & " has DISCONNECTED.", "", 0, "HomeSeer", 0, True)
                Else
                    WriteMon("HSTouch Server", "Client " & UserConn.Name.Trim & " has DISCONNECTED.", "", 0, "HomeSeer", 0, True)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The id is stored as the last successful transaction before "&lt;id&gt;|OK" is sent, ended by
    ''' the same Chr(2) terminator used for the CLOSE message.
    ''' </summary>
    Protected Sub ReplySuccess(ByVal Command_Args As Command_Data)
        Command_Args.sender.Last_OK_Trans_ID = Command_Args.id
        Command_Args.sender.SendData(Command_Args.id & "|OK" & Chr(2))
    End Sub
    ''' <summary>
    ''' Arguments are forwarded to HandleRcvCommandQ in swapped order: the command data first, then
    ''' the sending connection.
    ''' </summary>
    Protected Sub OnLineReceived(ByRef sender As ClientConnection, Command_Args As Command_Data)
        HandleRcvCommandQ(Command_Args, sender)
    End Sub

End Class

End Namespace
