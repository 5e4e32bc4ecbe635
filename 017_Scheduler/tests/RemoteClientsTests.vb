Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Threading
Imports Belikov.GenuineChannels.GenuineTcp
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The ways into a running core from outside: the ASCII control port (log in, then set a device)
''' and a remote client on the remoting port (hs_server.rem): a wrong password is refused, a logged
''' on client receives the core's events through its receiver (RemoteClient.rem).
''' </summary>
Public Class RemoteClientsTests

    ''' <summary>
    ''' The credentials shared by all three tests; the user is added with admin rights.
    ''' </summary>
    Private Const USER As String = "remotetest"
    Private Const PASSWORD As String = "remote-pw"

    Public Sub New()
        EngineHarness.StartEngine()
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        SyncLock Global_Lists.UserList.SyncRoot
            ' The user list is shared and the constructor runs for every test, so the user is
            ' added only once.
            If Not Global_Lists.UserList.ContainsKey(USER) Then
                Global_Lists.UserList.Add(USER, New Users With {.username = USER, .password = PASSWORD, .Rights = Users.UserRights.vAdmin})
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Port 0 makes the OS pick an unused port, which is read and then released for the code under
    ''' test to bind.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub AsciiPortLogsInAndSetsADevice()
        Dim dv As DeviceClass = EngineHarness.AddDevice("ASCII lamp")
        ' SaveSettingWithFile below is given an empty file name; the settings file object is
        ' created only if none exists, under gExePath's Config folder.
        If Global_Vars2.gSettingsINI Is Nothing Then
            Global_Vars2.gSettingsINI = New CiniFile With {.INIFile = Path.Combine(Global_Vars2.gExePath, "Config", "settings.ini")}
        End If
        ' The port number, the bind address and the enable flag are all set before StartIfEnabled.
        SaveSettingWithFile("Settings", "gASCIIPort", FreePort.ToString, "")
        Global_Vars.gServerAddressBind = "127.0.0.1"
        Global_Vars.gEnableASCIIPort = True
        ASCIIControl.StartIfEnabled()
        Try
            Dim port As ASCIIControl = ASCIIControl.Running
            Assert.NotNull(port)
            Using client As TcpClient = Connect(port)
                Dim reader As New StreamReader(client.GetStream)
                Dim writer As New StreamWriter(client.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}

                ' Before AU succeeds, CV is refused, and a wrong password is refused too. After
                ' both refusals the device value must still not be 100.
                writer.WriteLine("CV," & dv.HSRef & ",100")
                Assert.Equal("error, not authorized", reader.ReadLine)
                writer.WriteLine("AU," & USER & ",wrong")
                Assert.Equal("error, no user or bad pass", reader.ReadLine)
                Assert.NotEqual(100.0, dv.HSdevValue)

                writer.WriteLine("AU," & USER & "," & PASSWORD)
                Assert.Equal("ok", reader.ReadLine)
                writer.WriteLine("CV," & dv.HSRef & ",100")
                ' the port may tell of the device's change (DC,ref,value,old) before its answer
                Dim answer As String = reader.ReadLine
                ' At most one DC line is skipped before the expected "ok".
                If answer.StartsWith("DC,") Then answer = reader.ReadLine
                Assert.Equal("ok", answer)
                Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 10), "the device was not set")
            End Using
        Finally
            ' Stopped and disabled so that the next test starts its own port.
            ASCIIControl.StopRunning()
            Global_Vars.gEnableASCIIPort = False
        End Try
    End Sub

    <Fact>
    Public Sub AsciiPortKeepsTheCommandsOfTwoClientsApart()
        If Global_Vars2.gSettingsINI Is Nothing Then
            Global_Vars2.gSettingsINI = New CiniFile With {.INIFile = Path.Combine(Global_Vars2.gExePath, "Config", "settings.ini")}
        End If
        SaveSettingWithFile("Settings", "gASCIIPort", FreePort.ToString, "")
        Global_Vars.gServerAddressBind = "127.0.0.1"
        Global_Vars.gEnableASCIIPort = True
        ASCIIControl.StartIfEnabled()
        Try
            Using a As TcpClient = Connect(ASCIIControl.Running), b As TcpClient = Connect(ASCIIControl.Running)
                Dim readA As New StreamReader(a.GetStream), readB As New StreamReader(b.GetStream)
                Dim writeA As New StreamWriter(a.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                Dim writeB As New StreamWriter(b.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                ' one client's command arrives in two parts, another's whole command comes between them
                writeA.Write("AU," & USER)
                Thread.Sleep(300)
                writeB.WriteLine("AU," & USER & "," & PASSWORD)
                Assert.Equal("ok", readB.ReadLine)
                writeA.WriteLine("," & PASSWORD)
                Assert.Equal("ok", readA.ReadLine)
            End Using
        Finally
            ASCIIControl.StopRunning()
            Global_Vars.gEnableASCIIPort = False
        End Try
    End Sub

    ''' <summary>
    ''' A client of the port that was started; the listener is started on its own thread.
    ''' </summary>
    Private Shared Function Connect(ByVal port As ASCIIControl) As TcpClient
        ' Tries every 100 ms while the port number is 0 or connecting fails. The 10 second
        ' deadline is checked only when a SocketException is caught, and after it the exception is
        ' rethrown.
        Dim until As Date = Now.AddSeconds(10)
        Do
            Try
                If port.ASCIIPortNumber > 0 Then
                    Dim c As New TcpClient
                    c.Connect(IPAddress.Loopback, port.ASCIIPortNumber)
                    ' A 10 second receive timeout makes a missing answer end ReadLine with an
                    ' error instead of blocking the test.
                    c.ReceiveTimeout = 10000
                    Return c
                End If
            Catch ex As SocketException
                If Now > until Then Throw
            End Try
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' The receiver that a remote client publishes (RemoteClient.rem).
    ''' </summary>
    Public Class Receiver
        Inherits MarshalByRefObject
        Implements IRemoteReceiver

        ''' <summary>
        ''' Each callback is stored as {evtype, parms}, under a lock on the list, since remoting
        ''' calls arrive on other threads.
        ''' </summary>
        Public ReadOnly Events As New List(Of Object())

        Public Function EventCallBack(ByVal evtype As Integer, ByVal parms() As Object) As Object Implements IRemoteReceiver.EventCallBack
            SyncLock Events
                Events.Add(New Object() {evtype, parms})
            End SyncLock
            Return Nothing
        End Function

        ''' <summary>
        ''' Matches an event of the given type whose fifth parameter is the device ref. Entries with
        ''' no parameters or fewer than five are skipped, so a VALUE_CHANGE whose p(4) equals
        ''' dv.HSRef returns True.
        ''' </summary>
        Public Function Has(ByVal evtype As Integer, ByVal dvRef As Integer) As Boolean
            SyncLock Events
                For Each e As Object() In Events
                    Dim p() As Object = CType(e(1), Object())
                    If CInt(e(0)) = evtype AndAlso p IsNot Nothing AndAlso p.Length > 4 AndAlso CInt(p(4)) = dvRef Then Return True
                Next
            End SyncLock
            Return False
        End Function

        ''' <summary>
        ''' Returning Nothing from InitializeLifetimeService gives the object an infinite remoting
        ''' lease, so the receiver does not expire during the wait.
        ''' </summary>
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class

    <Fact>
    Public Sub RemoteClientIsRefusedAWrongPasswordAndReceivesEvents()
        Dim dv As DeviceClass = EngineHarness.AddDevice("Remote lamp")
        Dim port As Integer = FreePort()
        ' The core's side, as StartClientRemoting publishes it (on a free port here).
        Dim props As New Hashtable From {{"port", port}, {"name", "remote"}, {"priority", 100}, {"bindTo", "127.0.0.1"}}
        Dim server As New GenuineTcpChannel(props, Nothing, Nothing)
        ChannelServices.RegisterChannel(server, False)
        ' The core's application object is published as hs_server.rem, the URI the client proxy
        ' below asks for.
        RemotingServices.Marshal(Global_Vars.hsiface, "hs_server.rem")
        ' The client's side: its own channel and its receiver.
        Dim client As New GenuineTcpChannel(New Hashtable From {{"name", "client"}, {"bindTo", "127.0.0.1"}}, Nothing, Nothing)
        ChannelServices.RegisterChannel(client, False)
        Dim receiver As New Receiver
        ' The receiver is published at RemoteClients.RECEIVER_URI, where the core calls back a
        ' logged-on client.
        RemotingServices.Marshal(receiver, RemoteClients.RECEIVER_URI)
        Try
            ' A proxy to the published object over the gtcp scheme on the chosen port.
            Dim hs As hsapplication = DirectCast(Activator.GetObject(GetType(hsapplication), "gtcp://127.0.0.1:" & port & "/hs_server.rem"), hsapplication)
            Dim before As Integer = RemoteClients.Count

            ' A wrong password gets "Not Authorized" and adds no client, while the right one
            ' returns "" and adds exactly one.
            Assert.Equal("Not Authorized", hs.Connect(USER, "wrong", "127.0.0.1"))
            Assert.Equal(before, RemoteClients.Count)

            Assert.Equal("", hs.Connect(USER, PASSWORD, "127.0.0.1"))
            Assert.Equal(before + 1, RemoteClients.Count)

            ' The value change must reach the receiver through the core's event callback.
            hs.SetDeviceValueByRef(dv.HSRef, 100, True)
            Assert.True(EngineHarness.WaitFor(Function() receiver.Has(HomeSeerAPI.Enums.HSEvent.VALUE_CHANGE, dv.HSRef), 10), "no value change event reached the remote client")
        Finally
            ' Disconnecting the objects and unregistering both channels lets a later run register
            ' channels with the same names again, which remoting would otherwise refuse.
            RemotingServices.Disconnect(receiver)
            RemotingServices.Disconnect(Global_Vars.hsiface)
            ChannelServices.UnregisterChannel(client)
            ChannelServices.UnregisterChannel(server)
        End Try
    End Sub

End Class
