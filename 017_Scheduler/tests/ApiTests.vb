Imports System.IO
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Devices

''' <summary>
''' The API object (hsapplication) as plug-ins, scripts and clients use it: a device of the core's
''' device list is found, set and read back through it, a device string is set by the device's
''' code as the energy-monitor plug-in and the thermostat functions set it, and a control of a
''' Z-Wave node's device reaches the node. The controls of a device as the pages draw them
''' (functions.controlsall) and the feature order as a plug-in reads and sets it.
''' </summary>
Public Class ApiTests

    ''' <summary>
    ''' xUnit makes a new instance for every test, but StartEngine returns at once after the first
    ''' call because of its started flag, so the engine threads start once per run.
    ''' </summary>
    Public Sub New()
        EngineHarness.StartEngine()
    End Sub

    <Fact>
    Public Sub ADeviceOfTheListIsFoundSetAndReadBackThroughTheApi()
        Dim dv = EngineHarness.AddDevice("Api lamp")
        Dim hs As IHSApplication = New hsapplication
        ' Devices from earlier tests stay in DeviceListSL, so the lookup by name relies on each
        ' test using a name no other test uses.
        Dim ref As Integer = hs.GetDeviceRefByName("Api lamp")
        Assert.Equal(dv.HSRef, ref)
        hs.SetDeviceValueByRef(ref, 100, True)
        Assert.Equal(100, hs.DeviceValue(ref))
        ' The status text comes from the On pair at value 100 that AddDevice gave the device.
        Assert.Equal("On", hs.CAPIGetStatus(ref).Status)
    End Sub

    <Fact>
    Public Sub ADeviceStringIsSetByTheDeviceCode()
        Dim meter = EngineHarness.AddDevice("Api meter")
        meter.HSCode = Global_Utils.GetFreeVirtualCode(meter)
        Dim other = EngineHarness.AddDevice("Api meter 2")
        ' The second device's code is the first one's code with "0" appended (e.g. X and X0), so
        ' the assertion below shows the string went only to the device whose code matches exactly.
        other.HSCode = meter.HSCode & "0"
        ' The plug-in holds the class and passes hc & dc, e.g. "Q3".
        Dim hs As hsapplication = New hsapplication
        ' The address is the house code and device code joined, as a plug-in holding the class
        ' would pass them.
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
        ' The same hsapplication also serves the plug-in SDK interface, whose DeleteDevice reports
        ' success and removes the entry, so a lookup by ref gives Nothing.
        Dim hs4 As HomeSeer.PluginSdk.IHsController = New hsapplication
        Assert.True(hs4.DeleteDevice(dv.HSRef))
        Assert.Null(Global_Utils.GetDeviceByRef(dv.HSRef))
    End Sub

    <Fact>
    Public Sub APluginDisablesADeviceThroughTheApi()
        Dim dv = EngineHarness.AddDevice("Api heater")
        Dim hs As New hsapplication
        Assert.True(CBool(hs.GetPropertyByRef(dv.HSRef, HomeSeer.PluginSdk.Devices.EProperty.IsEnabled)))
        ' Setting IsEnabled to False through the property dictionary shows up on the device as the
        ' DISABLE misc flag, and reading the property back turns it into False.
        hs.UpdateDeviceByRef(dv.HSRef, New Dictionary(Of HomeSeer.PluginSdk.Devices.EProperty, Object) From {{HomeSeer.PluginSdk.Devices.EProperty.IsEnabled, False}})
        Assert.True(dv.MISC_Check(Nothing, Enums.dvMISC.DISABLE))
        Assert.False(CBool(hs.GetPropertyByRef(dv.HSRef, HomeSeer.PluginSdk.Devices.EProperty.IsEnabled)))
    End Sub

    <Fact>
    Public Sub AnEnergyDatabaseLeftMidWriteIsRolledBackWhenRead()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "energyjournal_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim live As String = Path.Combine(folder, "Energy.hsd")
        Dim left As String = Path.Combine(folder, "Left.hsd")
        Dim db As New AlvoTra.EnergyDatabase
        Assert.True(db.CreateEnergyDB(live))
        ' cache_size=2 keeps SQLite's page cache tiny, so changes made inside the open transaction
        ' spill into the database file itself. The journal then holds the original pages, as after
        ' a crash in the middle of a write.
        Using conn As New System.Data.SQLite.SQLiteConnection With {.ConnectionString = "data source=" & live}
            conn.Open()
            Dim cmd = conn.CreateCommand
            cmd.CommandText = "PRAGMA cache_size=2"
            cmd.ExecuteNonQuery()
            For i As Integer = 1 To 100
                ' 100 rows with 200-character names fill enough pages that the update below must
                ' spill to disk.
                cmd.CommandText = "INSERT INTO Energy (dvRef, Name, DateAdded) VALUES (" & i & ", 'Meter " & New String("m"c, 200) & "', '2026-01-01')"
                cmd.ExecuteNonQuery()
            Next
            Using tx = conn.BeginTransaction
                cmd.CommandText = "UPDATE Control SET Database_Version = 999; UPDATE Energy SET Name = 'Gone'"
                cmd.ExecuteNonQuery()
                ' the program stops here: the file and its journal as a crash leaves them
                File.Copy(live, left)
                File.Copy(live & "-journal", left & "-journal")
            End Using
        End Using
        db.SetDB(left)
        ' Opening the copy with its hot journal makes SQLite roll the journal back. The version
        ' read is therefore 102, not the 999 written inside the uncommitted transaction.
        Assert.Equal(102, db.GetDBVersion(False))
        Using conn As New System.Data.SQLite.SQLiteConnection With {.ConnectionString = "data source=" & left}
            conn.Open()
            Dim cmd = conn.CreateCommand
            cmd.CommandText = "SELECT count(*) FROM Energy WHERE Name LIKE 'Meter%'"
            ' All 100 names are back to "Meter…", so the update to 'Gone' was undone as well.
            Assert.Equal(100L, CLng(cmd.ExecuteScalar))
        End Using
        Directory.Delete(folder, True)
    End Sub

End Class

''' <summary>
''' A control carried out through the API on a Z-Wave node's device (as the device page and the
''' event device actions carry it out) goes through the executive to the node of the controller
''' stand-in.
''' </summary>
<Collection("Z-Wave")>
Public Class ApiZWaveTests

    ''' <summary>
    ''' xUnit injects the fixture shared by the whole "Z-Wave" collection, so its controller and
    ''' nodes carry state from one test to the next.
    ''' </summary>
    Private ReadOnly F As ZWaveFixture

    Public Sub New(ByVal fixture As ZWaveFixture)
        F = fixture
        ' StartExecutive returns early once ExecQ exists, so the device-command thread is started
        ' once; it is a background thread.
        EngineHarness.StartExecutive()
    End Sub

    <Fact>
    Public Sub AControlOfANodesDeviceReachesTheNode()
        Dim hs As IHSApplication = Global_Vars.hsiface
        Dim dm As DeviceClass = ZWaveFixture.DeviceOfNode(3)
        Dim cc As New CAPI.CAPIControl
        cc.Ref = dm.HSRef
        cc.ControlValue = 30
        ' CAPIControlHandler reports success as soon as the control is accepted. The node and the
        ' device value change later on the executive's thread, hence the waits of up to 30
        ' seconds.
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

    ''' <summary>
    ''' Adds a control-only single-value pair. Every call puts it at row 1, column 1, so all
    ''' controls added this way share one place on the page.
    ''' </summary>
    Private Shared Sub AddControl(ByVal dv As DeviceClass, ByVal value As Double, ByVal label As String, ByVal render As Enums.CAPIControlType)
        Dim p As New VSVGPairs.VSPair(ePairStatusControl.Control)
        p.PairType = VSVGPairs.VSVGPairType.SingleValue
        p.Value = value
        p.Status = label
        p.Render = render
        p.Render_Location.Row = 1
        p.Render_Location.Column = 1
        dv.VSPairs.SetValue(p)
    End Sub

    <Fact>
    Public Sub StackedControlsAreAllDrawnWithASliderWithoutRange()
        Dim dv As DeviceClass = EngineHarness.AddDevice("Stacked buttons")
        ' Clears the On and Off pairs from AddDevice, leaving only the four buttons (values 1 to
        ' 4) and the slider at 50.
        dv.VSPairs.ClearAll()
        For i As Integer = 1 To 4
            AddControl(dv, i, "Scene" & i.ToString, Enums.CAPIControlType.Button)
        Next
        AddControl(dv, 50, "Level", Enums.CAPIControlType.ValuesRangeSlider)
        Dim html As String = Global_UtilsHS4.functions.controlsall(dv.HSRef.ToString)
        Assert.NotNull(html)
        For i As Integer = 1 To 4
            Assert.Contains(">Scene" & i.ToString & "</button>", html)
        Next
        ' The slider is a single-value pair with no range, yet it is still drawn, with an id built
        ' from the device ref.
        Assert.Contains("id='slider_" & dv.HSRef.ToString & "'", html)
    End Sub

    ''' <summary>
    ''' Returns the root at index 0 followed by the features in the order given. Each feature and
    ''' the root are linked both ways, and each feature's DisplayIndex is taken from priorities.
    ''' </summary>
    Private Shared Function DeviceWithFeatures(ByVal name As String, ByVal priorities() As Integer) As DeviceClass()
        Dim root As DeviceClass = EngineHarness.AddDevice(name)
        root.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Parent_Root
        Dim all As New List(Of DeviceClass) From {root}
        For i As Integer = 0 To priorities.Length - 1
            Dim f As DeviceClass = EngineHarness.AddDevice(name & " feature " & (i + 1).ToString)
            f.HSRelationshipRaw = HomeSeerAPI.Enums.eRelationship.Child
            f.HSAssociatedDevice_Add(root.HSRef)
            f.DisplayIndex = priorities(i)
            root.HSAssociatedDevice_Add(f.HSRef)
            all.Add(f)
        Next
        Return all.ToArray
    End Function

    <Fact>
    Public Sub AFeatureWithoutPriorityAfterOneWithPriorityOneIsListedAfterIt()
        ' Priorities {1, 0} mean feature 1 has priority 1 and feature 2 has none. The expected
        ' order d(1), d(2) shows that a feature without a priority comes after the one with
        ' priority 1.
        Dim d = DeviceWithFeatures("Api thermostat", {1, 0})
        Dim hs As New hsapplication
        Dim dev As HsDevice = hs.GetDeviceWithFeaturesByRef(d(0).HSRef)
        Assert.Equal({d(1).HSRef, d(2).HSRef}, dev.FeatureDisplayPriority.ToArray)
        ' Read through GetPropertyByRef, DisplayIndex on the root gives the same ordered list of
        ' feature refs.
        Assert.Equal({d(1).HSRef, d(2).HSRef}, CType(hs.GetPropertyByRef(d(0).HSRef, EProperty.DisplayIndex), List(Of Integer)).ToArray)
    End Sub

    <Fact>
    Public Sub ANewFeatureOrderGivenAsAssociatedDevicesIsKept()
        Dim d = DeviceWithFeatures("Api sensor", {1, 2})
        Dim hs As New hsapplication
        ' The given order d(2), d(1) overrides the priorities 1 and 2 set when the features were
        ' made.
        hs.UpdateDeviceByRef(d(0).HSRef, New Dictionary(Of EProperty, Object) From {{EProperty.AssociatedDevices, New List(Of Integer) From {d(2).HSRef, d(1).HSRef}}})
        Assert.Equal({d(2).HSRef, d(1).HSRef}, hs.GetDeviceWithFeaturesByRef(d(0).HSRef).FeatureDisplayPriority.ToArray)
    End Sub

End Class
