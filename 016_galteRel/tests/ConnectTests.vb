Imports System.IO
Imports System.Reflection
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
''' The program against a core run in this process and served on the plug-in API port (10400), as
''' PluginInit serves it: connect and list the devices (frmConnect), find and show one (frmSearch,
''' the main window's device panel), run one of its controls and trigger an event from the main
''' window.
''' </summary>
Public Class ConnectTests

    Private Const PLUGIN_API_PORT As Integer = 10400

    <Fact>
    Public Sub ConnectsListsShowsAndControlsADevice()
        Dim dv As DeviceClass = StartCore()
        Dim ev As EventClass = AddEvent("Lamp on from galteRel", dv)
        Dim service As IScsServiceApplication = ServeCore()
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
    ''' Serves the core's API object on the plug-in API port (waiting while another program holds
    ''' the port).
    ''' </summary>
    Private Shared Function ServeCore() As IScsServiceApplication
        Dim until As Date = Now.AddMinutes(3)
        Do
            Dim service As IScsServiceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint("127.0.0.1", PLUGIN_API_PORT))
            service.AddService(Of IHSApplication, hsapplication)(Global_Vars.hsiface)
            Try
                service.Start()
                Return service
            Catch ex As Exception When Now < until
                Try
                    service.Stop()
                Catch
                End Try
                Thread.Sleep(1000)
            End Try
        Loop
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
