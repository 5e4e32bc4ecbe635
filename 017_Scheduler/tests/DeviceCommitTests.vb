Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' CommitDeviceStatusNow with the event engine only (no SC_main object, as in engine-only runs):
''' a pending value change is committed and the device's change flag cleared.
''' </summary>
Public Class DeviceCommitTests

    <Fact>
    Public Sub ValueChangeIsCommittedWithoutTheMainObject()
        EngineHarness.StartEngine()
        Dim dv As DeviceClass = EngineHarness.AddDevice("Hall lamp")
        dv.NewDevValue = 100
        dv.ChangedValueORString = True
        Global_Utils.CommitDeviceStatusNow()
        Assert.Equal(100.0, dv.HSdevValue)
        Assert.False(dv.ChangedValueORString, "the change was not committed (an error in the commit loop leaves it pending)")
    End Sub

End Class
