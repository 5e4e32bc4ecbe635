Imports Xunit
Imports Scheduler

''' <summary>
''' A command to an end point of a multi-channel node (ZWaveFixture's controller stand-in): the
''' encapsulation addresses that end point, and its report comes back as the encapsulated command.
''' </summary>
<Collection("Z-Wave")>
Public Class ZWaveMultiChannelMendTests

    Private ReadOnly F As ZWaveFixture

    Public Sub New(ByVal fixture As ZWaveFixture)
        F = fixture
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

End Class
