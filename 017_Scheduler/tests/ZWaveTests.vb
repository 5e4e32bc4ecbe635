Imports System.Net
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports ZWaveController

''' <summary>
''' The core's Z-Wave code against the controller stand-in (stubs/ZWaveController) on a loopback
''' port, configured as the program's "Ethernet" interface: the controller and its nodes are read
''' into devices, a device set from the core sends SEND_DATA to its node and takes the value, a
''' node's report changes its device, and the thermostat functions list the thermostat node.
''' </summary>
Public Class ZWaveFixture
    Implements IDisposable

    Public ReadOnly Controller As SerialApiController
    Public ReadOnly InitResult As String

    Public Sub New()
        Controller = New SerialApiController
        Dim port As Integer = Controller.Start(IPAddress.Loopback, 0)
        Global_Vars.gSelectedZwaveInterface = "Ethernet"
        Global_Vars.gZwaveIPAddress = "127.0.0.1"
        Global_Vars.gZwaveEthernetPort = port
        ' The classes the start-up creates before the Z-Wave interface (SC_main.StartUp_CreateClasses_1).
        ' (Other tests of this assembly may have made them already; they are shared.)
        If String.IsNullOrEmpty(Global_Vars2.gExePath) Then Global_Vars2.gExePath = EngineHarness.RunFolder
        ' the executive's thread that ApiZWaveTests starts ends with the run
        EngineHarness.EndWithTheRun()
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication()
        If Global_Vars2.gHSPI Is Nothing Then Global_Vars2.gHSPI = New clsHSPI
        Global_Vars.gZwave = New clsZwave
        InitResult = Global_Vars.gZwave.Init(False)
        ' The node sync runs on its own thread; the devices of nodes 2 to 5 appear when it is done.
        EngineHarness.WaitFor(Function() DeviceOfNode(2) IsNot Nothing AndAlso DeviceOfNode(3) IsNot Nothing AndAlso
                           DeviceOfNode(4) IsNot Nothing AndAlso DeviceOfNode(5) IsNot Nothing AndAlso
                           Not Global_Vars.gZwave.SyncingNodes, 120)
        ' The levels the sync read are applied once it is done (Set_New_Level_Proc holds them).
        Threading.Thread.Sleep(5000)
    End Sub

    Public Shared Function DeviceOfNode(ByVal node As Integer) As DeviceClass
        Return ZWave_Utils.Find_First_Device_Using_ZWave_NodeID(node)
    End Function

    ''' <summary>As SC_main.ShutDownApp shuts Z-Wave down: its polling and executive threads, then the interface.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim zw As clsZwave = Global_Vars.gZwave
        For Each t As Threading.Thread In {zw.PollThread, zw.ExecThread}
            If t Is Nothing Then Continue For
            t.Abort()
            t.Join(10000)
        Next
        Try
            zw.ShutDown_ZWave()
        Catch ex As Exception
        End Try
        Controller.Stop()
    End Sub

End Class

<CollectionDefinition("Z-Wave")>
Public Class ZWaveCollection
    Implements ICollectionFixture(Of ZWaveFixture)
End Class

<Collection("Z-Wave")>
Public Class ZWaveTests

    Private ReadOnly F As ZWaveFixture

    Public Sub New(ByVal fixture As ZWaveFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub TheControllerAndItsNodesAreReadIntoDevices()
        Assert.Equal("", F.InitResult)
        Assert.True(Global_Vars.gZwaveInitialized, "the interface did not come up")
        Dim api As ZwaveAPI = Global_Vars.gZwave.zwave1
        Assert.Equal(1, api.NodeID)
        Assert.Equal(5, api.SerialAPIVersion)
        Assert.Equal(New Byte() {&HC0, &HFF, &HEE, &H1}, api.HomeIDRaw)
        For Each node As Integer In {1, 2, 3, 4, 5}
            Assert.True(api.ZWNodes(node).Exists, "node " & node.ToString & " is not in the node list")
        Next
        ' Every node but the controller itself has its device, marked as a Z-Wave node device.
        Assert.Null(ZWaveFixture.DeviceOfNode(1))
        For Each node As Integer In {2, 3, 4, 5}
            Dim dv As DeviceClass = ZWaveFixture.DeviceOfNode(node)
            Assert.True(dv IsNot Nothing, "no device for node " & node.ToString)
            Assert.NotEqual(0UI, dv.Misc And 4096UI)
            Assert.False(String.IsNullOrEmpty(dv.hc & dv.dc), "the device of node " & node.ToString & " has no code")
        Next
        Assert.Equal(ZW_Constants.ZW_GENERIC_DEVICE_CLASS.GENERIC_TYPE_THERMOSTAT, ZWaveFixture.DeviceOfNode(4).zwave_nodetype)
        Assert.True(ZWaveFixture.DeviceOfNode(3).ZWave_CheckClass(Zensys.ZWave.CommandClasses.Types.SWITCH_MULTILEVEL))
        ' The temperature sensor's device knows its sensor type from the node's first report.
        Assert.Equal(CInt(ZW_Constants.ZW_Multilevel_Sensor_Type.Air_Temperature), ZWaveFixture.DeviceOfNode(5).ZWave_SensorType)
    End Sub

    <Fact>
    Public Sub SettingANodesDeviceSendsSendDataAndTheDeviceTakesTheValue()
        Dim dv As DeviceClass = ZWaveFixture.DeviceOfNode(3)
        Assert.NotNull(dv)
        Dim before As Integer = F.Controller.SentToNodes.Length
        ' Dim to 40 %, as the device page and the events send it through the executive.
        ExecCommand.ExecWait(dv, dv.hc, dv.dc, 4, 40)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.SentToNodes.Skip(before).Any(Function(s) s.StartsWith("3: 26 01 28") OrElse s.StartsWith("3: 20 01 28")), 30),
                    "no SEND_DATA with the level went to node 3: " & String.Join(" | ", F.Controller.SentToNodes))
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(3).Level = 40, 10), "the node did not take the level")
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 40, 30), "the device value is " & dv.HSdevValue.ToString)
        Assert.Equal(4, Global_Utils.GetDeviceStatus(dv.hc, dv.dc))
        ' On and off of the switch: SWITCH_BINARY_SET FF / 00, the device at 100 (on) and 0 (off).
        Dim sw As DeviceClass = ZWaveFixture.DeviceOfNode(2)
        ExecCommand.ExecWait(sw, sw.hc, sw.dc, 2)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(2).Level = 255, 30), "the switch was not turned on: " & String.Join(" | ", F.Controller.SentToNodes))
        Assert.True(EngineHarness.WaitFor(Function() sw.HSdevValue = 100, 30), "the switch device value is " & sw.HSdevValue.ToString)
        Assert.Equal(2, Global_Utils.GetDeviceStatus(sw.hc, sw.dc))
        ExecCommand.ExecWait(sw, sw.hc, sw.dc, 3)
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.Nodes(2).Level = 0, 30), "the switch was not turned off")
        Assert.True(EngineHarness.WaitFor(Function() sw.HSdevValue = 0, 30), "the switch device value is " & sw.HSdevValue.ToString)
        Assert.Equal(3, Global_Utils.GetDeviceStatus(sw.hc, sw.dc))
    End Sub

    <Fact>
    Public Sub AReportOfTheNodeChangesTheDeviceValue()
        Dim dv As DeviceClass = ZWaveFixture.DeviceOfNode(2)
        Assert.NotNull(dv)
        ' The switch is turned on at the wall: it reports 255.
        Assert.True(F.Controller.ReportLevel(2, 255))
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue <> 0, 30), "the device value stayed " & dv.HSdevValue.ToString)
        Assert.Equal(2, Global_Utils.GetDeviceStatus(dv.hc, dv.dc))
        Assert.True(F.Controller.ReportLevel(2, 0))
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 0, 30), "the device value stayed " & dv.HSdevValue.ToString)
        Assert.Equal(3, Global_Utils.GetDeviceStatus(dv.hc, dv.dc))
        ' The dimmer is dimmed at the wall to 70 %.
        Dim dm As DeviceClass = ZWaveFixture.DeviceOfNode(3)
        Assert.True(F.Controller.ReportLevel(3, 70))
        Assert.True(EngineHarness.WaitFor(Function() dm.HSdevValue = 70, 30), "the dimmer device value is " & dm.HSdevValue.ToString)
        Assert.Equal(4, Global_Utils.GetDeviceStatus(dm.hc, dm.dc))
        ' The sensor reports 72.5 F; the device shows it in the program's scale.
        Dim sn As DeviceClass = ZWaveFixture.DeviceOfNode(5)
        Dim expected As String = If(Global_Vars.gGlobalTempScaleF, "72.5", "22.5")
        Assert.True(F.Controller.ReportLevel(5, 725))
        Assert.True(EngineHarness.WaitFor(Function() If(sn.HSdevString, "").Contains(expected), 30), "the sensor device shows " & sn.HSdevString)
    End Sub

    <Fact>
    Public Sub AReportInAMultiCommandFrameAnswersTheGet()
        ' Node 2 answers CONFIGURATION_GET of parameter 42 in a MULTI_CMD frame holding
        ' CONFIGURATION_REPORT 42, size 1, value 7.
        Dim before As Integer = F.Controller.SentToNodes.Length
        Dim node As New Threading.Thread(Sub()
                                             If EngineHarness.WaitFor(Function() F.Controller.SentToNodes.Skip(before).Any(Function(s) s.StartsWith("2: 70 05 2A")), 10) Then
                                                 F.Controller.SendNodeReport(2, New Byte() {&H8F, &H1, 1, 5, &H70, &H6, 42, 1, 7})
                                             End If
                                         End Sub)
        node.Start()
        Dim v As Integer = -1
        Assert.True(Global_Vars.gZwave.Get_Configuration_Value(2, 42, v, True), "no answer to the GET")
        Assert.Equal(7, v)
    End Sub

    <Fact>
    Public Sub ASensorChildTakesTheScaleTheNodeSupports()
        ' Node 5 reports the supported scales of its air temperature as the bitmask 02: only
        ' scale 1 (Fahrenheit).
        Dim sn As DeviceClass = ZWaveFixture.DeviceOfNode(5)
        ZWave_Devices.SyncNodes_Step2_ClassSubDevices_UtilChild_SensorMultilevel_Util(sn, ZW_Constants.ZW_Multilevel_Sensor_Type.Air_Temperature, 5, False)
        Dim child As DeviceClass = Global_Vars.gZwave.Find_Associated_Device_by_ccType(5, Zensys.ZWave.CommandClasses.Types.SensorMultilevel, -1, ZW_Constants.ZW_Multilevel_Sensor_Type.Air_Temperature, -1)
        Assert.NotNull(child)
        Assert.Equal(1, child.ZWave_SensorScale)
    End Sub

    <Fact>
    Public Sub ADelayedDeviceActionOfASceneButtonBecomesAnEventOfTheEngine()
        ' What a scene controller button's manual scene makes for a node with a delay: a one-off
        ' event that dims the device to 30 % in five minutes, deleted after it ran.
        Dim dm As DeviceClass = ZWaveFixture.DeviceOfNode(3)
        Dim at As Date = Now.AddMinutes(5)
        Dim e As New ZWaveEvent
        e.evref = Global_Utils.GenEvRef()
        e.ev_abs_time = trigger_type_values.TYPE_TIME
        e.ev_time = CDate(Format(at, "T"))
        e.ev_date = FormatDateTime(at, DateFormat.ShortDate)
        e.misc = 16
        e.misc2 = 16
        Dim a As New EventActionClass
        a.action_type = action_type_value.ACTION_DEVICE
        a.device_refs = dm.Ref.ToString
        a.device_command = 4
        a.device_dimto = device_dimto_value.DIMTO_ABSOLUTE
        a.device_dimval = 30
        e.actions.Add(a)
        e.group = "Delayed Actions"
        e.Name = Global_Utils.MakeNameUnique(dm.Name & " (delayed action)")
        Dim ev As EventClass = e.Add()
        Try
            Assert.Same(ev, Global_Vars2.EventManager.GetEvent(ev.evRef))
            Assert.True(ev.MiscCheck(evMISC.DELAYED_ACTION))
            Assert.True(ev.MiscCheck(evMISC.DEL_AFTER_TRIG))
            Assert.Equal("Delayed Actions", ev.EvGroup.Group)
            Dim back As New ZWaveEvent(ev)
            Assert.Equal(CInt(trigger_type_values.TYPE_TIME), back.ev_abs_time)
            Assert.Equal(Format(at, "T"), Format(back.ev_time, "T"))
            Assert.Equal(1, back.actions.Count)
            Dim ba As EventActionClass = CType(back.actions(1), EventActionClass)
            Assert.Equal(dm.Ref.ToString, ba.device_refs)
            Assert.Equal(4, ba.device_command)
            Assert.Equal(30, ba.device_dimval)
        Finally
            Global_Vars2.EventManager.RemoveEvent(ev.evRef)
        End Try
    End Sub

    <Fact>
    Public Sub TheThermostatFunctionsListTheThermostatNode()
        Assert.True(EngineHarness.WaitFor(Function() Global_Vars.ThermPlug IsNot Nothing, 60), "the thermostat functions were not started")
        Dim tp As HSPI_ZWAVETHERM.HSPI = Global_Vars.ThermPlug
        Assert.True(EngineHarness.WaitFor(Function() tp.NThermostats >= 1, 60), "no thermostat in the thermostat functions")
        Dim n As Integer = tp.GetThermByAddress(4)
        Assert.True(n >= 1, "node 4 is not among the thermostats")
        Assert.Equal("4", tp.ThermAddress(n))
        ' The status page (ZWStat_status) shows one form per thermostat, headed by its name.
        Dim page As String = HSPI_ZWAVETHERM.ZWTherm_Util.sp.GenPage("ZWStat_status")
        Assert.Contains("Therm" & n.ToString, page)
        Assert.Contains(tp.ThermName(n), page)
    End Sub

    <Fact>
    Public Sub TheAlarmTypesOfASupportedReportAreTheBitsOfItsMask()
        ' Bit 1 of the first mask byte is type 1 (smoke), bit 0 of the second is type 8.
        Dim types() As ZW_Constants.ZW_CLASS_ALARM_TYPES = Global_Vars.gZwave.Handle_Alarm_Supported_Report(New Byte() {&H71, &H8, 2, &H2, &H1})
        Assert.Equal({ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_SMOKE_V2, ZW_Constants.ZW_CLASS_ALARM_TYPES.ALARM_POWER_MANAGEMENT_V2}, types)
    End Sub

    <Fact>
    Public Sub AWaterMetersReportAndChildTakeAWaterUnit()
        ' METER_REPORT of a water meter (type 3, rate 1 in &H23), scale 2 (US gallons), one value byte: 12.
        Dim value, prev As Double
        Dim delta As Integer
        Dim text As String = ""
        Dim scale As ZW_Constants.ZW_CLASS_METER_V2_SCALE
        Dim type As ZW_Constants.ZW_CLASS_METER_TYPE
        Dim rate As ZW_Constants.ZW_CLASS_METER_RATES
        Assert.True(Global_Vars.gZwave.Handle_Meter_Report(New Byte() {&H32, 2, &H23, &H11, 12}, value, prev, delta, text, scale, type, rate))
        Assert.Equal(ZW_Constants.ZW_CLASS_METER_TYPE.WATER, type)
        Assert.Equal(12.0, value)
        Assert.Equal("US Gallons", text)
        ' the meter child made for that scale, on the node 5 device
        Dim supp As New ZW_Constants.ZW_CLASS_METER_SUPPORTED With {.Populate = New Byte() {&H3, &H4}}
        ZWave_Devices.SyncNodes_Step2_ClassSubDevices_UtilChild_Meter_Util(ZWaveFixture.DeviceOfNode(5), supp, ZW_Constants.ZW_CLASS_METER_V2_SCALE.WATER_USGal)
        Dim child As DeviceClass = Global_Vars.gZwave.Find_Associated_Device_by_ccType(5, Zensys.ZWave.CommandClasses.Types.ClassMeter, -1, ZW_Constants.ZW_CLASS_METER_TYPE.WATER, ZW_Constants.ZW_CLASS_METER_V2_SCALE.WATER_USGal)
        Assert.EndsWith("Water Meter US Gallons", child.Name)
    End Sub

    <Fact>
    Public Sub AScenesThermostatSetpointIsKeptUnderACommaDecimalCulture()
        Dim was As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim d As New clsZWSceneData With {.NodeID = 4, .dvRef = 7}
            d.ThermScene = New clsZwave.Cooper_Therm_Scene With {.ZWNodeID = 4, .SceneID = 3, .ThermSetpoint = 21.5}
            Dim sc As New clsZWScene
            sc.AllSceneData_Set_Array({d})
            ' As zwscenes.json stores the scene and reads it back.
            Dim back() As clsZWSceneData = New JsonZWScene(sc).GetScene().AllSceneData_Array
            Assert.Equal(1, back.Length)
            Assert.NotNull(back(0).ThermScene)
            Assert.Equal(21.5, back(0).ThermScene.ThermSetpoint)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = was
        End Try
    End Sub

    <Fact>
    Public Sub TheDevicePagesWakeUpIntervalListCoversTheWholeRange()
        Dim dv As DeviceClass = EngineHarness.AddDevice("Z-Wave wake-up sensor")
        dv.ZWave_Classes_Set_Array = {Zensys.ZWave.CommandClasses.Types.WakeUp}
        Try
            For Each interval As String In {"0", "60"}
                ' 1 minute to 10 hours, by no step or by minutes: too many to list each one.
                dv.ZWave_WakeUp_Supported_String = "60,36000,3600," & interval
                Dim page As Task(Of String) = Task.Run(Function() Web_UI_Devices.ModDevice_Zwave("/zwcf?dvref=" & dv.HSRef.ToString, New StateObject, True))
                Assert.True(page.Wait(30000), "the page did not finish for the interval step " & interval)
                Dim sel As String = page.Result.Substring(page.Result.IndexOf("wakeup_interval_V2_1E"))
                sel = sel.Substring(0, sel.IndexOf("</select>"))
                Dim last As String = Text.RegularExpressions.Regex.Matches(sel, "value=""(\d+)""").Cast(Of Text.RegularExpressions.Match).Last.Groups(1).Value
                Assert.True(CInt(last) > 30000, "the list ends at " & last & " s for the interval step " & interval)
            Next
        Finally
            SyncLock Global_Lists.DeviceListSL.SyncRoot
                Global_Lists.DeviceListSL.Remove("K" & dv.HSRef.ToString)
            End SyncLock
        End Try
    End Sub

    <Fact>
    Public Sub AGetToEndPointNineGoesToThatEndPointAndItsReportComesBack()
        ' CONFIGURATION_GET of parameter 77 to end point 9 of node 5: MULTI_CHANNEL_CMD_ENCAP from
        ' end point 1 to end point 9. End point 9 answers with CONFIGURATION_REPORT 77, size 1,
        ' value 3.
        Dim before As Integer = F.Controller.SentToNodes.Length
        Dim node As New Threading.Thread(Sub()
                                             If EngineHarness.WaitFor(Function() F.Controller.SentToNodes.Skip(before).Any(Function(s) s.StartsWith("5: 60 0D 01 09 70 05 4D")), 10) Then
                                                 F.Controller.SendNodeReport(5, New Byte() {&H60, &HD, 9, 1, &H70, &H6, 77, 1, 3})
                                             End If
                                         End Sub)
        node.Start()
        Dim ret() As Byte = Global_Vars.gZwave.Command_MultiChannel_Real(5, 9, New Byte() {&H70, &H5, 77}, True, &H70, New Byte() {&H6}, True)
        Assert.True(F.Controller.SentToNodes.Skip(before).Any(Function(s) s.StartsWith("5: 60 0D 01 09 70 05 4D")), "the GET did not go to end point 9: " & String.Join(" | ", F.Controller.SentToNodes.Skip(before)))
        Assert.NotNull(ret)
        Assert.True(ret.Length >= 5, "the answer is " & BitConverter.ToString(ret))
        Assert.Equal(New Byte() {&H70, &H6, 77, 1, 3}, ret.Take(5).ToArray)
    End Sub

    <Fact>
    Public Sub AConfigurationValueThatNeedsTwoBytesIsSentAsThoseBytes()
        Dim before As Integer = F.Controller.SentToNodes.Length
        ' 40000 is 9C 40: two bytes, sized from the value.
        Assert.Equal("", Global_Vars.gZwave.Set_Configuration(2, 9, 40000, True))
        Assert.True(EngineHarness.WaitFor(Function() F.Controller.SentToNodes.Skip(before).Any(Function(s) s.StartsWith("2: 70 04 09 02")), 10), "no CONFIGURATION_SET went to node 2")
        Assert.Contains("2: 70 04 09 02 9C 40", F.Controller.SentToNodes.Skip(before))
    End Sub

    <Fact>
    Public Sub AGetTheNodeDoesNotAnswerGivesNoLevel()
        ' Node 2 (a switch) has neither PROTECTION nor BATTERY, so it answers neither get; the
        ' send then gives the text "ERROR".
        Assert.Equal(-1, Global_Vars.gZwave.Get_Protection_Level_Real(2, True))
        Dim dv As DeviceClass = ZWaveFixture.DeviceOfNode(2)
        Assert.Equal(-1, Global_Vars.gZwave.Get_Set_Battery_Level(dv, clsZwave.eWaitOrNot.Wait, True, Nothing))
    End Sub

    <Fact>
    Public Sub TheMultiChannelGroupingsLimitAsksTheMultiChannelGroupings()
        Dim dv As DeviceClass = ZWaveFixture.DeviceOfNode(2)
        Dim was As Integer = dv.zwave_max_groups
        Dim before As Integer = F.Controller.SentToNodes.Length
        Try
            ' The switch does not answer MULTI_CHANNEL_ASSOCIATION_GROUPINGS_GET, so the default
            ' of 3 groups is taken.
            Assert.Equal(3, Global_Vars.gZwave.Get_Multi_Channel_Assoc_Groupings_Limit(dv))
            Assert.Contains("2: 8E 05", F.Controller.SentToNodes.Skip(before))
        Finally
            dv.zwave_max_groups = was
        End Try
    End Sub

    <Fact>
    Public Sub OptimizingTheNetworkWithoutAPageUpdatesEveryNode()
        Dim before As Integer = F.Controller.ReceivedFrames.Length
        ' As started from a script or the controller functions: no web page follows the run.
        Global_Vars.gZwave.Optimize_All_Nodes_NoARR()
        Dim frames() As String = F.Controller.ReceivedFrames.Skip(before).ToArray
        For Each node As Integer In {2, 3, 4, 5}
            Assert.True(frames.Any(Function(s) s.StartsWith("REQ 48 0" & node.ToString)), "no neighbour update for node " & node.ToString & ": " & String.Join(" | ", frames))
        Next
        Assert.Equal(2, Global_Vars.gZwave.RediscoverStatus)
    End Sub

    <Fact>
    Public Sub OptimizingTheNetworkEndsWithANodeStopOnEachRemoteInterface()
        ' a remote interface: a second controller on loopback, brought up as the start-up brings up a remote Ethernet unit
        Dim remoteController As New SerialApiController
        Dim remote As New ZwaveAPI
        Try
            Assert.Equal("", remote.Init(remoteController.Start(IPAddress.Loopback, 0), "127.0.0.1", ZwaveAPI.ZwaveInterfaceType.BOCA_ETHERNET))
            Global_Vars.gZwaveRemoteCol.Add(remote)
            Global_Vars.gZwave.Optimize_All_Nodes_NoARR()
            Assert.True(EngineHarness.WaitFor(Function() remoteController.ReceivedFrames.Any(Function(s) s.StartsWith("REQ 4A 05")), 10),
                        "no node stop on the remote interface: " & String.Join(" | ", remoteController.ReceivedFrames))
        Finally
            Global_Vars.gZwaveRemoteCol.Remove(remote)
            remote.ShutDown_ZWaveAPI()
            remoteController.Stop()
        End Try
    End Sub

End Class
