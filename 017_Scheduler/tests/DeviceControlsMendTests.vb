Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

''' <summary>
''' The controls of a device as the pages draw them (functions.controlsall): controls placed on
''' the same cell of the grid are stacked three to a row, and a slider without a range is drawn.
''' </summary>
Public Class DeviceControlsMendTests

    Public Sub New()
        EngineHarness.StartEngine()
    End Sub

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
        Assert.Contains("id='slider_" & dv.HSRef.ToString & "'", html)
    End Sub

End Class
