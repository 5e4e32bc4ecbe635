' Drives the event engine end to end. Each test builds devices and events with EngineHarness, and
' either lets the running clock and evaluator fire a trigger or calls Trigger.TriggerEvent_local
' directly. It then polls with WaitFor until an action has changed a device value, a counter, a
' timer or the delayed-event list. All tests share the engine, the device list and EventManager,
' which is why the assembly attribute below runs every test in the assembly one at a time. Every
' device and event name is unique, so leftovers from earlier tests do not match.
Imports System.IO
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The event engine as the program joins it: the per-second clock queues a time record, the
''' evaluator tests the triggers, the event runs and each action's own Handle does its work.
''' </summary>
Public Class EngineTests

    Public Sub New()
        ' StartEngine starts the event threads and the scheduler only on its first call in the
        ' run.
        EngineHarness.StartEngine()
    End Sub

    <Fact>
    Public Sub TimeTriggerRunsDeviceAction()
        Dim dv = EngineHarness.AddDevice("Lamp A")
        Dim t As New EvTrig_TIME
        t.TriggerSubType = 1
        ' The trigger time is 3 seconds ahead; waiting up to 10 seconds leaves room for the
        ' per-second clock to reach it.
        t.ev_time = Now.AddSeconds(3)
        EngineHarness.AddEvent("Lamp on at time", {t}, {EngineHarness.DeviceAction(dv, "On")})
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 10), "the device was not set by the time trigger's event")
    End Sub

    <Fact>
    Public Sub CounterTriggerFiresOnCounterAction()
        Dim dv = EngineHarness.AddDevice("Lamp B")
        Dim c As New clsCOUNTER("Visits")
        ' The counter is registered before any action or trigger names it.
        Global_Vars2.EventManager.AddCounter(c)
        Dim inc As New EvACT_COUNTER
        inc.CounterName = "Visits"
        inc.CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.Increment
        Dim bump = EngineHarness.AddEvent("Count a visit", {New EvTrig_MANUAL}, {inc})
        Dim ct As New EvTrig_COUNTER
        ct.TriggerSubType = 1
        ct.mvarCounterName = "Visits"
        ' The trigger is set to fire when the counter reaches 1, i.e. after the first increment by
        ' the manual event.
        ct.Value_Trigger = 1
        EngineHarness.AddEvent("First visit", {ct}, {EngineHarness.DeviceAction(dv, "On")})
        ' TriggerEvent_local returns True when the event is run. The device change only follows
        ' once the counter action and then the counter trigger have gone through the evaluator.
        Assert.True(Trigger.TriggerEvent_local(bump.evRef))
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 10), "the counter trigger's event did not run")
        Assert.True(EngineHarness.WaitFor(Function() c.Value = 1, 5), "the counter was not committed to 1")
    End Sub

    <Fact>
    Public Sub TimerActionStartsTimerAndTimerTriggerFires()
        Dim dv = EngineHarness.AddDevice("Lamp C")
        ' The timer must exist before the start action looks it up by name.
        Global_Vars2.EventManager.AddTimer(New clsTIMER("Oven"))
        Dim start As New EvACT_TIMER
        start.TimerName = "Oven"
        start.TimerAction = EvACT_TIMER.TIMER_ACTION_TYPE.StartOrRestart
        Dim go = EngineHarness.AddEvent("Start oven timer", {New EvTrig_MANUAL}, {start})
        Dim tt As New EvTrig_TIMER
        tt.TriggerSubType = 1
        tt.SetTimerName("Oven")
        ' The trigger fires when "Oven" has been running for 3 seconds; the 12-second wait covers
        ' starting the timer plus the clock's ticks.
        tt.SetTimerTimespan(TimeSpan.FromSeconds(3))
        EngineHarness.AddEvent("Oven timer at 3 s", {tt}, {EngineHarness.DeviceAction(dv, "On")})
        Assert.True(Trigger.TriggerEvent_local(go.evRef))
        Assert.True(EngineHarness.WaitFor(Function() Global_Vars2.EventManager.TimerGet("Oven").Running, 5), "the timer action did not start the timer")
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 12), "the timer trigger's event did not run")
    End Sub

    <Fact>
    Public Sub DelayedDeviceActionRunsAfterItsDelay()
        Dim dv = EngineHarness.AddDevice("Lamp D")
        Dim ev = EngineHarness.AddEvent("Lamp on later", {New EvTrig_MANUAL}, {EngineHarness.DeviceAction(dv, "On", 4)})
        Dim t0 As Date = Now
        Assert.True(Trigger.TriggerEvent_local(ev.evRef))
        ' A delayed action shows up as an event in the "Delayed Actions" group until it runs.
        Assert.True(EngineHarness.WaitFor(Function() Global_Vars2.EventManager.GetEvents("Delayed Actions", "All Types").Count > 0, 5), "no delayed event was made")
        Assert.NotEqual(100.0, dv.HSdevValue)
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 12), "the delayed device action did not run")
        ' The action's delay is 4 seconds; checking for at least 3 allows a second of slack
        ' between the clock's tick and t0.
        Assert.True(Now.Subtract(t0).TotalSeconds >= 3, "the delayed action ran before its delay")
        Assert.True(EngineHarness.WaitFor(Function() Global_Vars2.EventManager.GetEvents("Delayed Actions", "All Types").Count = 0, 5), "the delayed event was not removed after it ran")
    End Sub

    <Fact>
    Public Sub RemoveDelayedEventActionRemovesOnlyThatEventsCopies()
        Dim light = EngineHarness.AddEvent("Cellar Light", {New EvTrig_MANUAL}, {})
        Dim other = EngineHarness.AddEvent("Back Cellar Light", {New EvTrig_MANUAL}, {})
        ' Two delayed copies of the same event get distinct names, the second with " (1)"
        ' appended.
        Trigger.DelayTriggerLocal(600, light)
        Trigger.DelayTriggerLocal(600, light)
        Trigger.DelayTriggerLocal(600, other)
        ' This copy's name contains "Cellar Light" too, so keeping it shows the removal goes by
        ' the event's ref and not by a match on part of the name.
        Dim kept As EventClass = Global_Vars2.EventManager.GetEvent("Back Cellar Light (Delayed Event)")
        Try
            Dim cancel As New EvACT_REM_DEL_EVENT
            cancel.evRef_Remove = light.evRef
            Dim ev = EngineHarness.AddEvent("Cancel the cellar light", {New EvTrig_MANUAL}, {cancel})
            Assert.True(Trigger.TriggerEvent_local(ev.evRef))
            Assert.True(EngineHarness.WaitFor(Function() Global_Vars2.EventManager.GetEvent("Cellar Light (Delayed Event)") Is Nothing AndAlso
                                                          Global_Vars2.EventManager.GetEvent("Cellar Light (Delayed Event) (1)") Is Nothing, 10), "the event's delayed copies were not removed")
            Assert.Same(kept, Global_Vars2.EventManager.GetEvent(kept.evRef))
        Finally
            ' The kept copy is removed whatever the outcome, so it does not stay waiting in the
            ' shared event list.
            Global_Vars2.EventManager.RemoveEvent(kept.evRef)
        End Try
    End Sub

    <Fact>
    Public Sub DeviceValueTriggerFiresOnChange()
        Dim watched = EngineHarness.AddDevice("Door")
        Dim dv = EngineHarness.AddDevice("Hall light")
        Dim vt As New EvTrig_DEVICE_VALUE
        vt.TriggerSubType = 1
        vt.ev_trig_dvRef = watched.HSRef
        ' Sets the value the trigger waits for on the watched device to 100.
        vt.ProcessPostDeviceValue("100")
        EngineHarness.AddEvent("Door opens", {vt}, {EngineHarness.DeviceAction(dv, "On")})
        Global_Utils.SetDevValue(watched, 100, True)
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 10), "the device value trigger's event did not run")
    End Sub

    <Fact>
    Public Sub ActionsAfterARemovedOneAreKeptWhenTheListIsFirstRead()
        Dim dv = EngineHarness.AddDevice("Lamp E")
        Dim acts As New clsActionsInEvent(0)
        For i As Integer = 1 To 3
            Dim a As EvAct_BASE = EngineHarness.DeviceAction(dv, "On")
            ' All three actions get order -1 before being added.
            a.Action_Order = -1
            acts.Add(a)
        Next
        ' Removing the first action before the list is ever read must still leave the other two,
        ' both in GetAll and in Count.
        acts.Remove(0)
        Assert.Equal(2, acts.GetAll().Length)
        Assert.Equal(2, acts.Count())
    End Sub

    <Fact>
    Public Sub ThePreviousEventRanReachesTheCaller()
        Dim t As New Date(2026, 3, 4, 5, 6, 7)
        Global_Vars2.gPRELastEventTriggered = "Lights : Porch on"
        Global_Vars2.gPRELastEventTriggeredTime = t
        Dim name As String = ""
        Dim ran As Date = Date.MinValue
        Dim hs As HomeSeerAPI.IHSApplication = New hsapplication
        ' Both values come back through ByRef parameters filled from the two globals set above.
        hs.GetPreviousEventRan(name, ran)
        Assert.Equal("Lights : Porch on", name)
        Assert.Equal(t, ran)
    End Sub

End Class
