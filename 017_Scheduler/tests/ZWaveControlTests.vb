Imports System.Reflection
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The Z-Wave nodes of the controller stand-in (ZWaveFixture) controlled as the user controls
''' them: through the controls of the devices the node sync made (the JSON request, an event's
''' device action), the device status page's control form (posted to /stif), and a thermostat
''' whose commanded setpoint and mode, and its reports, show on its device at once.
''' </summary>
<Collection("Z-Wave")>
Public Class ZWaveControlTests

    Private ReadOnly F As ZWaveFixture

    Public Sub New(ByVal fixture As ZWaveFixture)
        F = fixture
        EngineHarness.StartEngine()
        EngineHarness.StartExecutive()
    End Sub

    <Fact>
    Public Sub TheSyncedSwitchAndDimmerAreControlledThroughTheirControls()
        Dim sw As DeviceClass = ZWaveFixture.DeviceOfNode(2)
        Dim dm As DeviceClass = ZWaveFixture.DeviceOfNode(3)
        ' An event whose device action turns the switch on.
        Dim ev As EventClass = EngineHarness.AddEvent("Z-Wave switch on", {New EvTrig_MANUAL}, {EngineHarness.DeviceAction(sw, "On")})
        Try
            Assert.True(Trigger.TriggerEvent_local(ev.evRef))
            Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(2).Level = 255, 30), "the event did not turn the switch on: " & String.Join(" | ", F.Controller.SentToNodes))
        Finally
            Global_Vars2.EventManager.RemoveEvent(ev.evRef)
        End Try
        ' The JSON request: the switch off, the dimmer (dimmed at the wall first) to 40.
        Assert.True(F.Controller.ReportLevel(3, 70))
        Assert.True(EngineHarness.WaitFor(Function() dm.HSdevValue = 70, 30), "the dimmer device value is " & dm.HSdevValue.ToString)
        Global_Vars.gAllowJSONRequests = True
        Dim web As New Web_Server
        web.HandleJSONRequest(New StateObject, "request=controldevicebyvalue&ref=" & sw.HSRef.ToString & "&value=0")
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(2).Level = 0, 30), "the switch was not turned off")
        web.HandleJSONRequest(New StateObject, "request=controldevicebyvalue&ref=" & dm.HSRef.ToString & "&value=40")
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(3).Level = 40, 30), "the dimmer was not dimmed (its controls: " & Global_Vars.hsiface.CAPIGetControl(dm.HSRef).Length.ToString & ")")
        Assert.True(EngineHarness.WaitFor(Function() dm.HSdevValue = 40, 30), "the dimmer device value is " & dm.HSdevValue.ToString)
    End Sub

    <Fact>
    Public Sub TheStatusPagesControlFormDimsTheNode()
        Dim dm As DeviceClass = ZWaveFixture.DeviceOfNode(3)
        ' The form as the page's SubmitForm posts it, through the web server's post handling.
        Web_Server.CreatePages()
        Dim post As MethodInfo = GetType(Web_Server).GetMethod("ServerPost", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim form As String = "ref_page=stif&control_device=" & dm.HSRef.ToString & "&bookmark=bm" & dm.HSRef.ToString & "&selectdim=60&IFrameRef=" & dm.HSRef.ToString
        post.Invoke(New Web_Server, New Object() {New StateObject, form, "POST /stif HTTP/1.1", True})
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(3).Level = 60, 30), "the dimmer was not dimmed: " & String.Join(" | ", F.Controller.SentToNodes))
        Assert.True(EngineHarness.WaitFor(Function() dm.HSdevValue = 60, 30), "the dimmer device value is " & dm.HSdevValue.ToString)
    End Sub

    <Fact>
    Public Sub AThermostatSetpointModeAndReportShowOnItsDeviceAtOnce()
        Assert.True(EngineHarness.WaitFor(Function() Global_Vars.ThermPlug IsNot Nothing AndAlso Global_Vars.ThermPlug.GetThermByAddress(4) >= 1, 60), "no thermostat for node 4")
        Dim tp As HSPI_ZWAVETHERM.HSPI = Global_Vars.ThermPlug
        Dim n As Integer = tp.GetThermByAddress(4)
        Dim ref As Integer = tp.StatObj(n).dv.HSRef
        ' The thermostat functions' setters (the status page's and the API's): no poll follows.
        Dim heat As Integer = If(Global_Vars.gGlobalTempScaleF, 72, 22)
        Dim before As Integer = F.Controller.SentToNodes.Length
        tp.CmdSetHeat(n, heat)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.SentToNodes.Skip(before).Any(Function(s) s.StartsWith("4: 43 01 01")), 10), "the setpoint did not reach the node")
        Assert.Contains("Setpoint (Heat): " & heat.ToString, Global_Vars.hsiface.DeviceString(ref))
        tp.CmdSetMode(n, HSPI_ZWAVETHERM.Thermostat.TM.Cool)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(4).ThermostatMode = 2, 10), "the mode did not reach the node")
        Assert.Contains("Mode: Cool", Global_Vars.hsiface.DeviceString(ref))
        ' The mode changed at the thermostat: its report.
        F.Controller.SendNodeReport(4, New Byte() {&H40, &H3, 1})
        Assert.True(EngineHarness.WaitFor(Function() Global_Vars.hsiface.DeviceString(ref).Contains("Mode: Heat"), 30), Global_Vars.hsiface.DeviceString(ref))
    End Sub

End Class
