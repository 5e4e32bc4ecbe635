Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' Waits off the window's thread while the window runs: an event whose script calls hs.WaitSecs
''' (wait, on the script's thread) and whose device action has a short delay (waitms, on the event's
''' thread). The window stands in for the main window's log, which adds a line and scrolls it into
''' view on its own thread (HS_main1.LocalLogEntry).
''' </summary>
<Collection("Scripts")>
Public Class WaitTests

    Private ReadOnly F As ScriptFixture

    Public Sub New(ByVal fixture As ScriptFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub AScriptsWaitAndADelayedDeviceActionFinishWhileTheWindowRuns()
        Dim waited = EngineHarness.AddDevice("Wait Lamp A")
        Dim delayed = EngineHarness.AddDevice("Wait Lamp B")
        File.WriteAllText(Path.Combine(EngineHarness.RunFolder, "scripts", "WaitTest.vb"),
            "Public Class WaitTest" & vbCrLf &
            "    Public Sub Main(ByVal Parms As Object)" & vbCrLf &
            "        hs.WaitSecs(1)" & vbCrLf &
            "        hs.SetDeviceValueByRef(" & waited.HSRef & ", 100, False)" & vbCrLf &
            "    End Sub" & vbCrLf &
            "End Class" & vbCrLf)
        Dim act = EngineHarness.DeviceAction(delayed, "On")
        act.delay = TimeSpan.FromSeconds(1.5)
        Dim ev = EngineHarness.AddEvent("Wait and switch", {New EvTrig_MANUAL}, {act})
        F.Hs.AddActionRunScript(ev.evRef, "WaitTest.vb", "Main", "")

        Dim shown As New Threading.ManualResetEvent(False)
        Dim window As Form = Nothing
        Dim ui As New Threading.Thread(Sub()
                                           window = New Form
                                           Dim log As New ListView With {.View = View.Details, .Dock = DockStyle.Fill}
                                           log.Columns.Add("Log", 300)
                                           window.Controls.Add(log)
                                           Dim tick As New Timer With {.Interval = 20}
                                           AddHandler tick.Tick, Sub()
                                                                     log.Items.Add(Now.ToString("HH:mm:ss.fff"))
                                                                     log.EnsureVisible(log.Items.Count - 1)
                                                                 End Sub
                                           AddHandler window.Shown, Sub() shown.Set()
                                           tick.Start()
                                           System.Windows.Forms.Application.Run(window)
                                       End Sub)
        ui.IsBackground = True
        ui.Start()
        Assert.True(shown.WaitOne(10000), "the window did not open")

        For run As Integer = 1 To 3
            F.Hs.SetDeviceValueByRef(waited.HSRef, 0, False)
            F.Hs.SetDeviceValueByRef(delayed.HSRef, 0, False)
            Assert.True(Trigger.TriggerEvent_local(ev.evRef))
            Assert.True(EngineHarness.WaitFor(Function() delayed.HSdevValue = 100, 10), "the delayed device action did not finish (run " & run & ")")
            Assert.True(EngineHarness.WaitFor(Function() waited.HSdevValue = 100, 120), "the script's wait did not finish (run " & run & ")")
        Next
        window.BeginInvoke(New MethodInvoker(AddressOf window.Close))
        ui.Join(10000)
    End Sub

End Class
