Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Messaging
Imports System.Threading
Imports Belikov.GenuineChannels.GenuineTcp
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

''' <summary>
''' The client library against a core run in this process, published as StartClientRemoting
''' publishes it (gtcp, hs_server.rem). The library always calls the fixed remoting port (8737),
''' which a running program may hold; here its calls for that port go to the free port that the test
''' core listens on.
''' </summary>
Public Class ClientTests

    Private Const USER As String = "velnofen"
    Private Const PASSWORD As String = "velnofen-pw"
    Private Const REMOTE_PORT As Integer = 8737

    ''' <summary>
    ''' The object registered for events; the library calls HSEvent late-bound.
    ''' </summary>
    Public Class Sink
        Public ReadOnly Events As New List(Of Object())

        Public Sub HSEvent(ByVal evtype As Integer, ByVal parms() As Object)
            SyncLock Events
                Events.Add(New Object() {evtype, parms})
            End SyncLock
        End Sub

        Public Function HasValueChange(ByVal dvRef As Integer) As Boolean
            SyncLock Events
                For Each e As Object() In Events
                    Dim p() As Object = CType(e(1), Object())
                    If CInt(e(0)) = Enums.HSEvent.VALUE_CHANGE AndAlso p IsNot Nothing AndAlso p.Length > 4 AndAlso CInt(p(4)) = dvRef Then Return True
                Next
            End SyncLock
            Return False
        End Function
    End Class

    <Fact>
    Public Sub ConnectsReadsADeviceReceivesItsEventAndRefusesAWrongPassword()
        Dim dv As DeviceClass = StartCore()
        Dim port As Integer = FreePort()
        Dim server As GenuineTcpChannel = PublishCore(port)
        Dim redirect As New PortRedirect(port)
        ChannelServices.RegisterChannel(redirect, False)
        Dim client As New VelnoFen.application
        Try
            client.SetHost("127.0.0.1")

            Assert.Equal("", client.Connect(USER, PASSWORD))
            Dim hs As hsapplication = client.GetHSRef
            Assert.NotNull(hs)
            Assert.Equal(0.0, hs.DeviceValueEx(dv.HSRef))
            client.Speak("remote test")

            Dim sink As New Sink
            Assert.Equal("", client.RegisterEventCB(Enums.HSEvent.VALUE_CHANGE, sink))
            hs.SetDeviceValueByRef(dv.HSRef, 100, True)
            Assert.Equal(100.0, hs.DeviceValueEx(dv.HSRef))
            Assert.True(WaitFor(Function() sink.HasValueChange(dv.HSRef), 15), "the value change did not reach the registered object")

            client.Disconnect()
            Assert.Null(client.GetHSRef)

            Assert.Contains("Not Authorized", client.Connect(USER, "wrong"))
            Assert.Null(client.GetHSRef)
            ' a refused login leaves nothing registered, so a retry with the right password connects
            Assert.Equal("", client.Connect(USER, PASSWORD))
        Finally
            client.Disconnect()
            RemotingServices.Disconnect(Global_Vars.hsiface)
            ChannelServices.UnregisterChannel(redirect)
            ChannelServices.UnregisterChannel(server)
        End Try
    End Sub

    ''' <summary>
    ''' The parts of the core that the remote API needs, as the program's start-up sets them: a
    ''' program folder, the API object, a user and a device with On (100) and Off (0) pairs.
    ''' </summary>
    Private Shared Function StartCore() As DeviceClass
        Dim folder As String = Path.Combine(Path.GetTempPath(), "velnofen_core_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "Config"))
        Global_Vars2.gExePath = folder
        If Global_Lists.gInHomeSeer.Count = 0 Then Global_Lists.gInHomeSeer.Add("test")
        Global_Vars2.gStartingUp = False
        Global_Vars2.gInShutDown = False
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        SyncLock Global_Lists.UserList.SyncRoot
            If Not Global_Lists.UserList.ContainsKey(USER) Then
                Global_Lists.UserList.Add(USER, New Users With {.username = USER, .password = PASSWORD, .Rights = Users.UserRights.vAdmin})
            End If
        End SyncLock

        Dim dv As New DeviceClass
        dv.HSRef = 4711
        dv.HSName = "Remote lamp"
        For Each v As Integer In {0, 100}
            Dim p As New VSVGPairs.VSPair(ePairStatusControl.Both)
            p.PairType = VSVGPairs.VSVGPairType.SingleValue
            p.Value = v
            p.Status = If(v = 0, "Off", "On")
            dv.VSPairs.SetValue(p)
        Next
        SyncLock Global_Lists.DeviceListSL.SyncRoot
            Global_Lists.DeviceListSL("K" & dv.HSRef.ToString) = dv
        End SyncLock
        Return dv
    End Function

    ''' <summary>
    ''' Publishes the core's API object as StartClientRemoting does, on the given loopback port.
    ''' </summary>
    Private Shared Function PublishCore(ByVal port As Integer) As GenuineTcpChannel
        Dim props As New Hashtable From {{"port", port}, {"name", "remote"}, {"priority", 100}, {"bindTo", "127.0.0.1"}}
        Dim server As New GenuineTcpChannel(props, Nothing, Nothing)
        ChannelServices.RegisterChannel(server, False)
        RemotingServices.Marshal(Global_Vars.hsiface, "hs_server.rem")
        Return server
    End Function

    ''' <summary>
    ''' Sends what the library addresses to the fixed remoting port (gtcp://127.0.0.1:8737/...) to
    ''' the test core's port, through the library's own channel ("gtcp"), so that its calls still
    ''' carry its address for the core's callbacks. Consulted before every other channel.
    ''' </summary>
    Private NotInheritable Class PortRedirect
        Implements IChannelSender

        Private ReadOnly _from As String
        Private ReadOnly _to As String

        Public Sub New(ByVal port As Integer)
            _from = "gtcp://127.0.0.1:" & REMOTE_PORT & "/"
            _to = "gtcp://127.0.0.1:" & port & "/"
        End Sub

        Public ReadOnly Property ChannelName As String Implements IChannel.ChannelName
            Get
                Return "test redirect"
            End Get
        End Property

        Public ReadOnly Property ChannelPriority As Integer Implements IChannel.ChannelPriority
            Get
                Return 1000
            End Get
        End Property

        Public Function Parse(ByVal url As String, ByRef objectURI As String) As String Implements IChannel.Parse
            objectURI = Nothing
            Return Nothing
        End Function

        Public Function CreateMessageSink(ByVal url As String, ByVal remoteChannelData As Object, ByRef objectURI As String) As IMessageSink Implements IChannelSender.CreateMessageSink
            objectURI = Nothing
            If url Is Nothing OrElse Not url.StartsWith(_from, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            For Each ch As IChannel In ChannelServices.RegisteredChannels
                Dim library As GenuineTcpChannel = TryCast(ch, GenuineTcpChannel)
                If library IsNot Nothing AndAlso library.ChannelName = "gtcp" Then
                    Return library.CreateMessageSink(_to & url.Substring(_from.Length), Nothing, objectURI)
                End If
            Next
            Return Nothing
        End Function
    End Class

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Shared Function WaitFor(ByVal test As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            If test() Then Return True
            Thread.Sleep(100)
        Loop While Now < until
        Return test()
    End Function

End Class
