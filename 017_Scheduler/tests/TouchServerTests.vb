' Starts the whole core in a separate AppDomain over a temporary copy of the test binaries, with
' settings files that put the web server and the touch server on free loopback ports, and drives
' the touch server through a raw socket client. TouchServerFixture builds the folder, creates
' TouchCoreHost in the new domain, polls until the host is ready and the touch port accepts
' connections, then adds one switch for the tests to set; disposing it hands host, domain and
' folder to CoreHost.EndIn. TouchClient frames each request as type|id|command|parameters and
' reads messages until one starts with that id. MediaPlayerStandIn answers plug-in calls through a
' RealProxy, so the music commands have players to ask, and records the name of each call.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit
Imports Scheduler
Imports HomeSeerAPI

''' <summary>
''' The core started as the program starts it (SC_main.Init), in a domain of its own over a
''' program folder of its own, with its touch server on a free port (Config\hspi_HSTouch.ini) and
''' its web server on 127.0.0.1.
''' </summary>
Public Class TouchCoreHost
    Inherits CoreHost

    Public ReadOnly Property TouchServerRunning As Boolean
        Get
            Return Global_Vars2.HST_Server IsNot Nothing
        End Get
    End Property

    ''' <summary>True once the start-up has made the API object and the touch server.</summary>
    Public ReadOnly Property Ready As Boolean
        Get
            ' gStartingUp must also be False, so Ready stays False until start-up has finished,
            ' even once both objects exist.
            Return Global_Vars.hsiface IsNot Nothing AndAlso Global_Vars2.HST_Server IsNot Nothing AndAlso Not Global_Vars2.gStartingUp
        End Get
    End Property

    ''' <summary>A device with On (100) and Off (0) controls; returns its reference.</summary>
    Public Function AddSwitch(ByVal name As String) As Integer
        ' NewDeviceRef gives only a reference; the device is then looked up by it, so the pairs
        ' below are set on the object held in the device list.
        Dim dv As New Classes.DeviceClass
        dv.HSRef = Global_Vars.hsiface.NewDeviceRef(name)
        dv = Global_Utils.GetDeviceByRef(dv.HSRef)
        ' Two single-value pairs for both status and control, 100 labelled On and 0 labelled Off;
        ' the touch tests set exactly these two values.
        For Each p As VSVGPairs.VSPair In {OnOff(100, "On", ePairControlUse._On), OnOff(0, "Off", ePairControlUse._Off)}
            dv.VSPairs.SetValue(p)
        Next
        Return dv.HSRef
    End Function

    ''' <summary>A media player plug-in (MediaPlayerStandIn) in the plug-in list, under its name (once).</summary>
    Public Sub AddMediaPlayer(ByVal name As String, ByVal volume As Integer)
        ' A name already in IOobjs is skipped, so tests that each add Player A and Player B share
        ' the pair added first and keep its volumes.
        If Global_Vars2.gHSPI.IOobjs.ContainsKey(name) Then Exit Sub
        ' The plug-in object is the transparent proxy, so every call made on it goes to
        ' MediaPlayerStandIn.Invoke.
        Global_Vars2.gHSPI.IOobjs.Add(name, New PluginHolder With {.PluginName = name, .obj_ref = New MediaPlayerStandIn(volume).GetTransparentProxy})
    End Sub

    Private mKeptTimer As HSPI_HSTOUCH.Module1.clsMusicTimers

    ''' <summary>Keeps the poll timer of the first music player in the list.</summary>
    Public Sub KeepFirstMusicTimer()
        ' Takes the first entry of MusicTimers, so a later musiccount can be checked for stopping
        ' the timer it replaces.
        mKeptTimer = CType(HSPI_HSTOUCH.Module1.MusicTimers.GetByIndex(0), HSPI_HSTOUCH.Module1.clsMusicTimers)
    End Sub

    ''' <summary>The kept poll timer still runs.</summary>
    Public ReadOnly Property KeptMusicTimerRuns As Boolean
        Get
            Return mKeptTimer.MTimer.Enabled
        End Get
    End Property

    Private Shared Function OnOff(ByVal value As Double, ByVal label As String, ByVal use As ePairControlUse) As VSVGPairs.VSPair
        Dim p As New VSVGPairs.VSPair(ePairStatusControl.Both)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.Value = value
        p.Status = label
        p.ControlUse = use
        Return p
    End Function
End Class

''' <summary>
''' A media player plug-in: its capabilities are media (&H20), its volume the one given; every other
''' call gives the empty value of its type.
''' </summary>
Public Class MediaPlayerStandIn
    Inherits Runtime.Remoting.Proxies.RealProxy
    Implements Runtime.Remoting.IRemotingTypeInfo

    Private ReadOnly mVolume As Integer
    ''' <summary>The names of the methods called, in order.</summary>
    Public ReadOnly Calls As New List(Of String)

    Public Sub New(ByVal volume As Integer)
        ' The proxy is made for MarshalByRefObject; casts to the plug-in interfaces still succeed
        ' because CanCastTo answers True for every type.
        MyBase.New(GetType(MarshalByRefObject))
        mVolume = volume
    End Sub

    Public Overrides Function Invoke(ByVal msg As Runtime.Remoting.Messaging.IMessage) As Runtime.Remoting.Messaging.IMessage
        Dim c As Runtime.Remoting.Messaging.IMethodCallMessage = CType(msg, Runtime.Remoting.Messaging.IMethodCallMessage)
        Calls.Add(c.MethodName)
        Dim t As Type = CType(c.MethodBase, Reflection.MethodInfo).ReturnType
        ' Value types get their default (0, False, a zeroed structure), reference types Nothing;
        ' Void is a value type that Activator cannot create, hence its own check.
        Dim ret As Object = If(t.IsValueType AndAlso t IsNot GetType(Void), Activator.CreateInstance(t), Nothing)
        ' Only Capabilities and get_Volume have set answers; reading the Volume property arrives
        ' here as the call get_Volume.
        If c.MethodName = "Capabilities" Then ret = &H20
        If c.MethodName = "get_Volume" Then ret = mVolume
        ' Answers with no out arguments and the call context of the request.
        Return New Runtime.Remoting.Messaging.ReturnMessage(ret, Nothing, 0, c.LogicalCallContext, c)
    End Function

    Public Property TypeName As String Implements Runtime.Remoting.IRemotingTypeInfo.TypeName

    Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements Runtime.Remoting.IRemotingTypeInfo.CanCastTo
        Return True
    End Function
End Class

''' <summary>
''' Starts one core for all tests of TouchServerTests and keeps it running until they have all run.
''' </summary>
Public Class TouchServerFixture
    Implements IDisposable

    Public ReadOnly TouchPort As Integer
    Public ReadOnly Folder As String
    Public ReadOnly Host As TouchCoreHost
    Public ReadOnly LampRef As Integer
    Private ReadOnly Domain As AppDomain

    Public Sub New()
        ' A new Guid in the folder name keeps this run's files apart from any other run's.
        Folder = Path.Combine(Path.GetTempPath(), "touch_tests_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        Directory.CreateDirectory(Path.Combine(Folder, "html"))
        ' Only .dll, .pdb and .config files are copied, giving the new domain the assemblies it
        ' loads from its ApplicationBase.
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            Dim ext As String = Path.GetExtension(f).ToLower
            If ext = ".dll" OrElse ext = ".pdb" OrElse ext = ".config" Then File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        ' Each port is free only when read, since its listener is stopped at once; one goes to the
        ' touch server, the other to the web server.
        TouchPort = FreePort()
        File.WriteAllText(Path.Combine(Folder, "Config", "settings.ini"),
                          "[Settings]" & vbCrLf & "gWebSvrPort=" & FreePort().ToString & vbCrLf & "gServerAddressBind=127.0.0.1" & vbCrLf &
                          "gLaunchWebStartup=False" & vbCrLf & "DisableSplash=True" & vbCrLf)
        File.WriteAllText(Path.Combine(Folder, "Config", "hspi_HSTouch.ini"),
                          "[Settings]" & vbCrLf & "PortNumber=" & TouchPort.ToString & vbCrLf & "gFoscamDiscover=False" & vbCrLf)

        ' The new domain's ApplicationBase is the folder, so its code loads the copied assemblies
        ' and its Config files are the ones written above.
        Domain = AppDomain.CreateDomain("touch", Nothing, New AppDomainSetup With {.ApplicationBase = Folder & Path.DirectorySeparatorChar})
        Host = CType(Domain.CreateInstanceAndUnwrap(GetType(TouchCoreHost).Assembly.FullName, GetType(TouchCoreHost).FullName), TouchCoreHost)
        Host.Start(Folder)
        Dim sw As Stopwatch = Stopwatch.StartNew
        ' Polls every 250 ms until the host is ready and the touch port accepts a connection, for
        ' at most 120 s; no error is raised on time-out, so a core that never starts leaves the
        ' tests to fail their own checks.
        Do Until (Host.Ready AndAlso Answers()) OrElse sw.Elapsed.TotalSeconds > 120
            Threading.Thread.Sleep(250)
        Loop
        ' Added after the wait, since AddSwitch uses hsiface, which Ready requires to be set.
        LampRef = Host.AddSwitch("Touch Lamp")
    End Sub

    ''' <summary>
    ''' Binding to port 0 lets the system choose a free port, which is read before the listener is
    ''' stopped.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' Any failure to connect counts as the touch server not answering yet.
    ''' </summary>
    Private Function Answers() As Boolean
        Try
            Using c As New TcpClient
                c.Connect(IPAddress.Loopback, TouchPort)
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        CoreHost.EndIn(Host, Domain, Folder)
    End Sub
End Class

''' <summary>
''' A touch client on loopback: messages type|id|command|parameters ended by Chr(2); the answer to
''' a request starts with its id.
''' </summary>
Public Class TouchClient
    Implements IDisposable

    Private ReadOnly mClient As New TcpClient
    Private ReadOnly mStream As NetworkStream
    ''' <summary>
    ''' Decoded text read past the end of a message, kept for the next call of NextMessage.
    ''' </summary>
    Private ReadOnly mPending As New StringBuilder
    ''' <summary>
    ''' Counts the requests on this connection; the first request has id 1.
    ''' </summary>
    Private mId As Integer

    Public Sub New(ByVal port As Integer)
        mClient.Connect(IPAddress.Loopback, port)
        ' A silent server makes Read fail after 30 s instead of hanging the test.
        mClient.ReceiveTimeout = 30000
        mStream = mClient.GetStream
    End Sub

    ''' <summary>Sends a request and returns the answer to it (after "id|").</summary>
    Public Function Ask(ByVal type As String, ByVal command As String, ByVal parms As String) As String
        mId += 1
        Dim id As String = mId.ToString
        ' With parms Nothing the last field is left out: the second request for the device list is
        ' COMMAND|2|getalldevices followed by Chr(2).
        Dim b() As Byte = Encoding.UTF8.GetBytes(type & "|" & id & "|" & command & If(parms Is Nothing, "", "|" & parms) & Chr(2))
        mStream.Write(b, 0, b.Length)
        ' Messages that do not start with this request's id are read and dropped until its answer
        ' arrives.
        Do
            Dim m As String = NextMessage()
            If m.StartsWith(id & "|") Then Return m.Substring(id.Length + 1)
        Loop
    End Function

    ''' <summary>
    ''' Returns the text before the first Chr(2) held in mPending and keeps the rest; only when no
    ''' whole message is held does it read more. A read of 0 bytes means the server closed the
    ''' connection.
    ''' </summary>
    Private Function NextMessage() As String
        Dim buf(65535) As Byte
        Do
            Dim s As String = mPending.ToString
            Dim i As Integer = s.IndexOf(Chr(2))
            If i >= 0 Then
                mPending.Remove(0, i + 1)
                Return s.Substring(0, i)
            End If
            Dim n As Integer = mStream.Read(buf, 0, buf.Length)
            If n <= 0 Then Throw New IOException("The touch server closed the connection")
            mPending.Append(Encoding.UTF8.GetString(buf, 0, n))
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Close()
    End Sub
End Class

''' <summary>
''' The built-in touch server: a client connects on loopback, logs in, lists the devices and sets
''' one; a wrong password is refused and device commands stay closed to it.
''' </summary>
Public Class TouchServerTests
    Implements IClassFixture(Of TouchServerFixture)

    Private ReadOnly F As TouchServerFixture

    Public Sub New(ByVal fixture As TouchServerFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub AClientConnectsLogsInListsTheDevicesAndSetsOne()
        Assert.True(F.Host.TouchServerRunning)
        Using c As New TouchClient(F.TouchPort)
            Assert.Equal("ok", c.Ask("CONNECT", "connect", "Kitchen:Panel"))
            Assert.Equal("OK", c.Ask("COMMAND", "authenticate", "default|default"))
            ' Records are separated by Chr(6) and fields by Chr(3); the name is field 1 and the
            ' reference field 4, and records with fewer than five fields are skipped.
            Dim devices() As String = c.Ask("COMMAND", "getalldevices", Nothing).Split(Chr(6))
            Dim lamp As String = devices.FirstOrDefault(Function(d) d.Split(Chr(3)).Length > 4 AndAlso d.Split(Chr(3))(1) = "Touch Lamp")
            Assert.NotNull(lamp)
            Assert.Equal(F.LampRef.ToString, lamp.Split(Chr(3))(4))
            Assert.Equal("OK", c.Ask("COMMAND", "setdevicevalue", F.LampRef.ToString & "|100"))
            ' The value is read from the core's device through the host, so an OK alone does not
            ' pass.
            Assert.Equal(100.0, F.Host.DeviceValue(F.LampRef))
            Assert.Equal("OK", c.Ask("COMMAND", "setdevicevalue", F.LampRef.ToString & "|0"))
            Assert.Equal(0.0, F.Host.DeviceValue(F.LampRef))
        End Using
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefused()
        Using c As New TouchClient(F.TouchPort)
            Assert.Equal("ok", c.Ask("CONNECT", "connect", "Hall:Panel"))
            ' After a refused login the connection stays open, but device commands answer
            ' Unauthorized.
            Assert.Equal("Unauthorized", c.Ask("COMMAND", "authenticate", "default|wrong"))
            Assert.Equal("Unauthorized", c.Ask("COMMAND", "getalldevices", Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub TheControlsOfADeviceComeAsSeparateRecords()
        Using c As New TouchClient(F.TouchPort)
            Assert.Equal("ok", c.Ask("CONNECT", "connect", "Den:Panel"))
            Assert.Equal("OK", c.Ask("COMMAND", "authenticate", "default|default"))
            ' Only field 0 of each record, the label, is compared; three labels come in this
            ' order, Toggle On/Off included, though AddSwitch made only On and Off pairs.
            Dim labels = c.Ask("COMMAND", "getdevicecontrol", F.LampRef.ToString).Split(Chr(6)).Select(Function(r) r.Split(Chr(3))(0))
            Assert.Equal({"Off", "On", "Toggle On/Off"}, labels.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub ALevelSetsASwitchWithoutADimControl()
        Using c As New TouchClient(F.TouchPort)
            Assert.Equal("ok", c.Ask("CONNECT", "connect", "Porch:Panel"))
            Assert.Equal("OK", c.Ask("COMMAND", "authenticate", "default|default"))
            ' dimab with 100 must set the switch, although its only pairs are On and Off.
            Assert.Equal("OK", c.Ask("COMMAND", "capihandlestatus", F.LampRef.ToString & "|dimab|100"))
            Assert.Equal(100.0, F.Host.DeviceValue(F.LampRef))
        End Using
    End Sub

    <Fact>
    Public Sub ThePlayerStatusIsOfTheRequestedPlugIn()
        F.Host.AddMediaPlayer("Player A", 10)
        F.Host.AddMediaPlayer("Player B", 20)
        Using c As New TouchClient(F.TouchPort)
            Assert.Equal("ok", c.Ask("CONNECT", "connect", "Lounge:Panel"))
            Assert.Equal("OK", c.Ask("COMMAND", "authenticate", "default|default"))
            Assert.StartsWith("2|2|", c.Ask("COMMAND", "musiccount", Nothing))
            ' state|volume|...: the volume of player 1 of plug-in 2
            Assert.Equal("20", c.Ask("COMMAND", "playerstatus", "2|1").Split("|"c)(1))
        End Using
    End Sub

    <Fact>
    Public Sub AskingTheMusicCountAgainLeavesOnePollTimerAPlayer()
        F.Host.AddMediaPlayer("Player A", 10)
        F.Host.AddMediaPlayer("Player B", 20)
        Using c As New TouchClient(F.TouchPort)
            Assert.Equal("ok", c.Ask("CONNECT", "connect", "Study:Panel"))
            Assert.Equal("OK", c.Ask("COMMAND", "authenticate", "default|default"))
            ' The first musiccount makes the poll timers and the first is kept; after the second
            ' musiccount the kept timer must be stopped, so repeating the command leaves no extra
            ' timer polling a player.
            c.Ask("COMMAND", "musiccount", Nothing)
            F.Host.KeepFirstMusicTimer()
            c.Ask("COMMAND", "musiccount", Nothing)
            Assert.False(F.Host.KeptMusicTimerRuns)
        End Using
    End Sub

    <Fact>
    Public Sub ClearingThePlaylistClearsThePlayersPlaylist()
        ' MusicAPI is given the proxy directly, without the core, and only the name of the call it
        ' makes is checked.
        Dim player As New MediaPlayerStandIn(10)
        Dim api As New HSPI_HSTOUCH.MusicAPI(CType(player.GetTransparentProxy, IMediaAPI_HS))
        api.ClearCurrentPlaylist()
        Assert.Contains("CurrentPlayListClear", player.Calls)
    End Sub

    <Fact>
    Public Sub APlaylistOfOneTrackIsListed()
        Dim hold As New HSPI_HSTOUCH.Module1.clsMusicAPIHold
        hold.Set_CurrentPlaylist = {New HSPI_HSTOUCH.Module1.track_desc With {.name = "Only song", .artist = "Band"}}
        ' Get_CurrentPlaylist(1) must give the one track first, as its name and artist, each
        ' followed by Chr(5).
        Assert.StartsWith("Only song" & Chr(5) & "Band" & Chr(5), hold.Get_CurrentPlaylist(1)(0))
    End Sub

End Class
