Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

''' <summary>
''' The API object (hsapplication) as plug-ins, scripts and clients use it: a device of the core's
''' device list is found, set and read back through it, a device string is set by the device's
''' code as the energy-monitor plug-in and the thermostat functions set it, and a control of a
''' Z-Wave node's device reaches the node.
''' </summary>
Public Class ApiTests

    Public Sub New()
        EngineHarness.StartEngine()
    End Sub

    <Fact>
    Public Sub ADeviceOfTheListIsFoundSetAndReadBackThroughTheApi()
        Dim dv = EngineHarness.AddDevice("Api lamp")
        Dim hs As IHSApplication = New hsapplication
        Dim ref As Integer = hs.GetDeviceRefByName("Api lamp")
        Assert.Equal(dv.HSRef, ref)
        hs.SetDeviceValueByRef(ref, 100, True)
        Assert.Equal(100, hs.DeviceValue(ref))
        Assert.Equal("On", hs.CAPIGetStatus(ref).Status)
    End Sub

    <Fact>
    Public Sub ADeviceStringIsSetByTheDeviceCode()
        Dim meter = EngineHarness.AddDevice("Api meter")
        meter.HSCode = Global_Utils.GetFreeVirtualCode(meter)
        Dim other = EngineHarness.AddDevice("Api meter 2")
        other.HSCode = meter.HSCode & "0"
        ' The plug-in holds the class and passes hc & dc, e.g. "Q3".
        Dim hs As hsapplication = New hsapplication
        hs.SetDeviceString(meter.hc & meter.dc, "0 Watts", True)
        Assert.Equal("0 Watts", hs.DeviceString(meter.HSRef))
        Assert.NotEqual("0 Watts", hs.DeviceString(other.HSRef))
        ' An address no device has changes nothing.
        hs.SetDeviceString("no such code", "1 Watts", True)
        Assert.Equal("0 Watts", hs.DeviceString(meter.HSRef))
    End Sub

    <Fact>
    Public Sub ADeviceDeletedThroughTheApiIsReportedDeleted()
        Dim dv = EngineHarness.AddDevice("Api deleted lamp")
        Dim hs4 As HomeSeer.PluginSdk.IHsController = New hsapplication
        Assert.True(hs4.DeleteDevice(dv.HSRef))
        Assert.Null(Global_Utils.GetDeviceByRef(dv.HSRef))
    End Sub

    <Fact>
    Public Sub APluginDisablesADeviceThroughTheApi()
        Dim dv = EngineHarness.AddDevice("Api heater")
        Dim hs As New hsapplication
        Assert.True(CBool(hs.GetPropertyByRef(dv.HSRef, HomeSeer.PluginSdk.Devices.EProperty.IsEnabled)))
        hs.UpdateDeviceByRef(dv.HSRef, New Dictionary(Of HomeSeer.PluginSdk.Devices.EProperty, Object) From {{HomeSeer.PluginSdk.Devices.EProperty.IsEnabled, False}})
        Assert.True(dv.MISC_Check(Nothing, Enums.dvMISC.DISABLE))
        Assert.False(CBool(hs.GetPropertyByRef(dv.HSRef, HomeSeer.PluginSdk.Devices.EProperty.IsEnabled)))
    End Sub

End Class

''' <summary>
''' A control carried out through the API on a Z-Wave node's device (as the device page and the
''' event device actions carry it out) goes through the executive to the node of the controller
''' stand-in.
''' </summary>
<Collection("Z-Wave")>
Public Class ApiZWaveTests

    Private ReadOnly F As ZWaveFixture

    Public Sub New(ByVal fixture As ZWaveFixture)
        F = fixture
        EngineHarness.StartExecutive()
    End Sub

    <Fact>
    Public Sub AControlOfANodesDeviceReachesTheNode()
        Dim hs As IHSApplication = Global_Vars.hsiface
        Dim dm As DeviceClass = ZWaveFixture.DeviceOfNode(3)
        Dim cc As New CAPI.CAPIControl
        cc.Ref = dm.HSRef
        cc.ControlValue = 30
        Assert.Equal(CAPI.CAPIControlResponse.All_Success, hs.CAPIControlHandler(cc))
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(3).Level = 30, 30), "the dimmer was not dimmed: " & String.Join(" | ", F.Controller.SentToNodes))
        Assert.True(EngineHarness.WaitFor(Function() dm.HSdevValue = 30, 30), "the dimmer device value is " & dm.HSdevValue.ToString)
        cc.ControlValue = 0
        hs.CAPIControlHandler(cc)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(3).Level = 0, 30), "the dimmer was not turned off")
        ' 255 is on.
        Dim sw As DeviceClass = ZWaveFixture.DeviceOfNode(2)
        Dim swc As New CAPI.CAPIControl
        swc.Ref = sw.HSRef
        swc.ControlValue = 255
        hs.CAPIControlHandler(swc)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(2).Level = 255, 30), "the switch was not turned on")
        swc.ControlValue = 0
        hs.CAPIControlHandler(swc)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(2).Level = 0, 30), "the switch was not turned off")
    End Sub

End Class
