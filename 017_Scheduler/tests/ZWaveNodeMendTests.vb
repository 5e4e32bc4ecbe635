Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' Node configuration, gets a node does not answer, the multi-channel groupings request and the
''' optimization of the whole network, against the controller stand-in (ZWaveFixture).
''' </summary>
<Collection("Z-Wave")>
Public Class ZWaveNodeMendTests

    Private ReadOnly F As ZWaveFixture

    Public Sub New(ByVal fixture As ZWaveFixture)
        F = fixture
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

End Class
