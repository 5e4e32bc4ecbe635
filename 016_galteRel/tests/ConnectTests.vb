Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Messaging
Imports System.Threading
Imports System.Windows.Forms
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports galteRel

''' <summary>
''' The program against a core run in this process and served as PluginInit serves it: connect and
''' list the devices (frmConnect), find and show one (frmSearch, the main window's device panel), run
''' one of its controls and trigger an event from the main window. The program always connects to
''' the fixed plug-in API port (10400), which a running program may hold; here its calls for that
''' port go to the free port that the test core is served on.
''' </summary>
Public Class ConnectTests

    Private Const PLUGIN_API_PORT As Integer = 10400

    <Fact>
    Public Sub ConnectsListsShowsAndControlsADevice()
        Dim dv As DeviceClass = StartCore()
        Dim ev As EventClass = AddEvent("Lamp off from galteRel", dv)
        Dim port As Integer = FreePort()
        Dim service As IScsServiceApplication = ServeCore(port)
        Dim redirect As New PortRedirect(port)
        ChannelServices.RegisterChannel(redirect, False)
        Try
            G.mf = New frmMain
            Dim host As IHSApplication = G.mf.OpenHsConnection("127.0.0.1")
            Assert.NotNull(host)

            ' frmConnect: the device list, the Location2 list and the event list
            Dim count As Integer = New frmConnect().LoadFromServer(host)
            Assert.True(count >= 1)
            Dim key As String = "Ground Kitchen Lamp"
            Assert.True(G.colDevices.ContainsKey(key))
            Dim fields As String() = G.colDevices(key)
            Assert.Equal({"Kitchen", "Ground", "Lamp", dv.HSRef.ToString}, fields.Take(4).ToArray)
            Assert.Contains("Ground", G.mf.cboLocation2.Items.Cast(Of String))
            Assert.Contains(ev.Name, G.mf.cboEvents.Items.Cast(Of String))

            ' frmSearch: choosing the device shows it in the main window
            Dim search As New frmSearch With {.MainForm = G.mf}
            search.ShowDevice(key)
            Assert.Equal("Lamp", G.mf.cboName.Text)
            Assert.Equal(dv.HSRef.ToString, G.mf.lblDevRef.Text)
            Assert.Equal("0", G.mf.lblValue.Text)
            Assert.Equal("Off", G.mf.lblStatus.Text)

            ' Run control: the Execute cell of the "On" control
            Dim row As Integer = -1
            For i As Integer = 0 To G.mf.grdCapi.Rows.Count - 1
                If CStr(G.mf.grdCapi.Rows(i).Cells(3).Value) = "On" Then row = i
            Next
            Assert.True(row >= 0, "no On control listed")
            Invoke(G.mf, "grdCapi_CellContentClick", G.mf.grdCapi, New DataGridViewCellEventArgs(1, row))
            Assert.Equal(100.0, dv.HSdevValue)
            Assert.Equal("100", G.mf.lblValue.Text)

            ' Trigger event: the event sets the device back to Off
            G.mf.cboEvents.SelectedIndex = G.mf.cboEvents.Items.IndexOf(ev.Name)
            Invoke(G.mf, "btnEvent_Click", G.mf.btnEvent, EventArgs.Empty)
            Assert.True(WaitFor(Function() dv.HSdevValue = 0, 10), "the triggered event did not run")
        Finally
            Try
                If G.mf IsNot Nothing AndAlso G.mf.client IsNot Nothing Then G.mf.client.Dispose()
            Catch ex As Exception
            End Try
            ChannelServices.UnregisterChannel(redirect)
            service.Stop()
        End Try
    End Sub

    Private Shared Sub Invoke(ByVal target As Object, ByVal handler As String, ByVal sender As Object, ByVal e As EventArgs)
        target.GetType().GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {sender, e})
    End Sub

    ''' <summary>
    ''' The parts of the core that the remote API needs, as the program's start-up sets them: a
    ''' program folder, the event engine, the API object and a device with On (100) and Off (0)
    ''' pairs in Ground / Kitchen.
    ''' </summary>
    Private Shared Function StartCore() As DeviceClass
        Dim folder As String = Path.Combine(Path.GetTempPath(), "galterel_core_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "Config"))
        Directory.CreateDirectory(Path.Combine(folder, "Data"))
        Global_Vars2.gExePath = folder
        If Global_Lists.gInHomeSeer.Count = 0 Then Global_Lists.gInHomeSeer.Add("test")
        Global_Vars.gEnableEventProcessing = True
        Global_Vars2.gStartingUp = False
        Global_Vars2.gInShutDown = False
        Global_Vars2.gCatchingUp = False
        Global_Vars.gPauseSystem = False
        Trigger.StartEventThreads()
        Trigger.InitScheduler()
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication

        Dim dv As New DeviceClass
        dv.HSRef = 4712
        dv.HSName = "Lamp"
        dv.HSLocation = "Kitchen"
        dv.HSLocation2 = "Ground"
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
    ''' A manually triggered event whose action sends the device's Off control.
    ''' </summary>
    Private Shared Function AddEvent(ByVal name As String, ByVal dv As DeviceClass) As EventClass
        Dim g As EventGroup = Global_Vars2.EventManager.GetEvGroup("Tests")
        If g Is Nothing Then
            g = New EventGroup
            g.Group = "Tests"
            Global_Vars2.EventManager.AddGroup(g)
        End If
        Dim ev As New EventClass
        ev.evRef = Global_Vars2.EventManager.GenEvRef
        ev.Name = name
        ev.SetEvGroup = g.Ref
        ev.Triggers.Add(New EvTrig_MANUAL, -1)
        Dim act As New EvACT_DEVICE
        Dim da As New EvACT_DEVICE.clsDevAction
        da.dvRef = dv.HSRef
        da.ControlLabel = "Off"
        act.DVAdd(da)
        ev.Actions.Add(act)
        Global_Vars2.EventManager.AddEvent(ev)
        Return ev
    End Function

    ''' <summary>
    ''' Serves the core's API object as PluginInit does, on the given loopback port.
    ''' </summary>
    Private Shared Function ServeCore(ByVal port As Integer) As IScsServiceApplication
        Dim service As IScsServiceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint("127.0.0.1", port))
        service.AddService(Of IHSApplication, hsapplication)(Global_Vars.hsiface)
        service.Start()
        Return service
    End Function

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' Sends what the program addresses to the service framework's host on the fixed plug-in API
    ''' port (tcp://127.0.0.1:10400/hscf-10400.rem) to the host on the test core's port instead.
    ''' Consulted before every other channel.
    ''' </summary>
    Private NotInheritable Class PortRedirect
        Implements IChannelSender

        Private ReadOnly _from As String
        Private ReadOnly _to As String
        Private ReadOnly _sender As New TcpClientChannel("test redirect sender", New BinaryClientFormatterSinkProvider)

        Public Sub New(ByVal port As Integer)
            _from = "tcp://127.0.0.1:" & PLUGIN_API_PORT & "/hscf-" & PLUGIN_API_PORT & ".rem"
            _to = "tcp://127.0.0.1:" & port & "/hscf-" & port & ".rem"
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
            If url Is Nothing OrElse Not url.Equals(_from, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return New UriSink(_sender.CreateMessageSink(_to, Nothing, objectURI), _to)
        End Function
    End Class

    ''' <summary>
    ''' Puts the address of the test core's host into each call before sending it on.
    ''' </summary>
    Private NotInheritable Class UriSink
        Implements IMessageSink

        Private ReadOnly _next As IMessageSink
        Private ReadOnly _uri As String

        Public Sub New(ByVal nextSink As IMessageSink, ByVal uri As String)
            _next = nextSink
            _uri = uri
        End Sub

        Public ReadOnly Property NextSink As IMessageSink Implements IMessageSink.NextSink
            Get
                Return _next
            End Get
        End Property

        Public Function SyncProcessMessage(ByVal msg As IMessage) As IMessage Implements IMessageSink.SyncProcessMessage
            msg.Properties("__Uri") = _uri
            Return _next.SyncProcessMessage(msg)
        End Function

        Public Function AsyncProcessMessage(ByVal msg As IMessage, ByVal replySink As IMessageSink) As IMessageCtrl Implements IMessageSink.AsyncProcessMessage
            msg.Properties("__Uri") = _uri
            Return _next.AsyncProcessMessage(msg, replySink)
        End Function
    End Class

    Private Shared Function WaitFor(ByVal test As Func(Of Boolean), ByVal seconds As Integer) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        Do
            If test() Then Return True
            Thread.Sleep(100)
        Loop While Now < until
        Return test()
    End Function

End Class
