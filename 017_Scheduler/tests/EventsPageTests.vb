' Drives the event editor's post-back handler directly with form strings shaped like the page
' script's posts. Each test then checks the engine's event objects, the HTML answer, or what a
' reload from a JSON store gives back. Field ids join the event's reference with a group and
' trigger suffix (_G0_T0) or an action suffix (_A0, _A1). The store tests follow a fixed order:
' point HSDB at a new JsonDatabase, post, save, remove every event, then load the same file into a
' second store, so anything found afterwards came from the file.
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The event editor (/Events, eventsPageBuilder) as the page's own script posts to it: the kind of
''' a trigger, the first action of an event, a device action's command, the message of a wrong
''' value, a phone trigger kept by the store, a deleted action, a trigger's type changed twice,
''' a device trigger's value set after its device, and the events kept when an import's file will
''' not read (the setup page's import_events).
''' </summary>
Public Class EventsPageTests

    ''' <summary>
    ''' Eight hex characters of a new GUID, fixed for the test run, so the JSON files saved by the
    ''' store tests get names that differ from run to run.
    ''' </summary>
    Private Shared ReadOnly RunId As String = Guid.NewGuid.ToString("N").Substring(0, 8)

    ''' <summary>
    ''' xUnit makes a new instance of the class for every test, so StartEngine runs before each of
    ''' them.
    ''' </summary>
    Public Sub New()
        EngineHarness.StartEngine()
    End Sub

    ''' <summary>A post of the page's script to the events page; the page's answer.</summary>
    Private Shared Function Post(ByVal data As String) As String
        ' A new page builder for each post, with the user name default; the string returned is
        ' what the page sends back, which some tests search for field names or messages.
        Return New eventsPageBuilder("Events").postBackProc(New StateObject With {.UserName = "default"}, data)
    End Function

    ''' <summary>An event as the page makes one: a new time trigger, not yet set.</summary>
    Private Shared Function NewEvent(ByVal name As String, ByVal actions() As EvAct_BASE) As EventClass
        ' A time trigger marked through Misc_Set as a new trigger, as the editor makes one before
        ' its kind and sub-kind are posted.
        Dim t As New EvTrig_TIME
        t.Misc_Set(evTrigMISC.NEW_TRIGGER)
        Return EngineHarness.AddEvent(name, {t}, actions)
    End Function

    <Fact>
    Public Sub ATimeTriggerChosenOnThePageFires()
        Dim dv = EngineHarness.AddDevice("Hall lamp")
        ' The trigger's id suffix is the event reference, then group 0 and trigger 0; an event
        ' with reference 12 gives 12_G0_T0.
        Dim r As String = NewEvent("Hall lamp at time", {EngineHarness.DeviceAction(dv, "On")}).evRef.ToString & "_G0_T0"
        ' Posts the kind and sub-kind lists both set to 1, with the id naming the sub-kind list as
        ' when that list changes; the next post sets the time on this trigger.
        Post("id=ID_SubTrig_" & r & "&Trig_" & r & "=1&SubTrig_" & r & "=1")
        ' The time is three seconds ahead, written in the current culture's long time format and
        ' escaped for the form.
        Post("id=evTime_" & r & "&Trig_" & r & "=1&SubTrig_" & r & "=1&evTime_" & r & "=" & Uri.EscapeDataString(Now.AddSeconds(3).ToLongTimeString))
        ' The On action brings the lamp's value to 100 only if the posted time was kept and the
        ' trigger fired.
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 10), "the time trigger set on the page did not fire")
    End Sub

    <Fact>
    Public Sub TheFirstActionAddedToAnEventIsKept()
        ' An event with no actions, so the AddAction post for slot A0 must create the first one,
        ' and the kind the page adds by default must be a device action.
        Dim ev = NewEvent("No action yet", {})
        Post("id=AddAction_" & ev.evRef.ToString & "_A0&AddAction_" & ev.evRef.ToString & "_A0=Submit")
        Assert.Single(ev.Actions.GetAll)
        Assert.IsType(Of EvACT_DEVICE)(ev.Actions.GetOne(0))
    End Sub

    <Fact>
    Public Sub TheScriptPostsADeviceActionsCommandSoThatItIsKept()
        Dim dv = EngineHarness.AddDevice("Porch fan")
        ' The device action starts with an empty command, so the device reaches 100 only through
        ' the On that the script posts.
        Dim ev = EngineHarness.AddEvent("Porch fan on", {New EvTrig_MANUAL}, {EngineHarness.DeviceAction(dv, "")})
        Dim a As String = ev.evRef.ToString & "_A0"
        Dim d As String = dv.HSRef.ToString
        ' the action's form as the page shows it once the device is chosen, and its command list
        ' set to On: the page's script (hsPB) posts it
        Dim js As New Jint.Engine
        ' Sets up window and $ for Jint: F lists the action form's fields, W wraps a list so that
        ' closest and find both return all of F, each loops over it and val reads the first value,
        ' and $.ajax keeps the posted data in sent.
        js.Execute("var window={},sent=null,F=[{name:'Act_" & a & "',value:'1'},{name:'ActionDeviceList_" & a & "_xxx1_dvRef" & d & "',value:'" & d & "'}," &
                   "{name:'ActionCommandList_" & a & "_ccc1_dvRef" & d & "',value:'On'},{name:'ActionStringSet_" & a & "_ccc1_dvRef" & d & "',value:''},{name:'DeviceActionDelay_" & a & "',value:'00:00:00'}];" &
                   "function W(l){return {length:l.length,closest:function(){return W(F);},find:function(){return W(F);},val:function(){return l[0].value;}," &
                   "each:function(fn){for(var i=0;i<l.length;i++){fn.call(l[i],i,l[i]);}}};}" &
                   "var $=function(x){return W([x]);};$.each=function(a,fn){for(var i=0;i<a.length;i++){fn(i,a[i]);}};$.isArray=Array.isArray;$.ajax=function(o){sent=o.data;};")
        ' The helper script with its script tags removed, so Jint runs it as plain JavaScript; the
        ' next line reads hsPB from window.
        js.Execute(clsJQuery.HelperScript().Replace("<script type='text/javascript'>", "").Replace("</script>", ""))
        ' Runs the post code the page attaches to the command list, with this bound to F(2), the
        ' field set to On, so the handler gets the form as the script gathers it.
        js.Execute("var hsPB=window.hsPB;(function(){" & clsJQuery.PostJs("Events", "ActionCommandList_" & a & "_ccc1_dvRef" & d, "ActionCommandList_" & a & "_ccc1_dvRef" & d, "this.value", True) & "}).call(F[2]);")
        ' The data captured by $.ajax goes to the handler unchanged.
        Post(js.Evaluate("sent").ToString)
        Assert.True(Trigger.TriggerEvent_local(ev.evRef))
        Assert.True(EngineHarness.WaitFor(Function() dv.HSdevValue = 100, 10), "the device action's On command was not kept")
    End Sub

    <Fact>
    Public Sub AWrongDelayShowsItsMessageOnceAndAGoodOneClearsIt()
        ' A run-event action with its event reference left empty; only the delay field is
        ' exercised.
        Dim ev = EngineHarness.AddEvent("Run later", {New EvTrig_MANUAL}, {New EvACT_RUN_EVENT})
        Dim a As String = ev.evRef.ToString & "_A0"
        Const msg As String = "Time value of abc is not formatted properly."
        ' Act 2 with an empty RunEventRef and the delay abc, which is not a time.
        Dim bad As String = Post("id=RunEventDelay_" & a & "&Act_" & a & "=2&RunEventRef_" & a & "=&RunEventDelay_" & a & "=abc")
        ' Splitting on the message gives one more piece than it has occurrences, so Length - 1
        ' counts them and must be exactly 1.
        Assert.Equal(1, bad.Split({msg}, StringSplitOptions.None).Length - 1)
        ' %3A is an escaped colon, so the delay is 00:00:06; the answer must redraw the whole
        ' event without the earlier message.
        Dim good As String = Post("id=RunEventDelay_" & a & "&Act_" & a & "=2&RunEventRef_" & a & "=&RunEventDelay_" & a & "=00%3A00%3A06")
        Assert.Contains("EntireEvent_" & ev.evRef.ToString, good)
        Assert.DoesNotContain(msg, good)
    End Sub

    <Fact>
    Public Sub APhoneTriggerMadeOnThePageIsKeptByTheStore()
        ' This test's store file under the program's Data folder, its path written with
        ' backslashes and passed through FixPath.
        Dim folder As String = Global_Utils.FixPath(Global_Vars2.gExePath & "\Data\phonepage" & RunId & ".json")
        Dim db As New JsonDatabase
        Global_Vars2.HSDB = db
        ' The store is set as the program's database before loading, so the page's changes and the
        ' save go through it.
        Assert.True(db.LoadConfig(folder, True))
        Dim r As String = NewEvent("Caller id on the page", {}).evRef.ToString & "_G0_T0"
        ' Kind 6 is chosen first with no sub-kind (-1), then sub-kind 3, then the phone line list
        ' set to 1; each post repeats the kind and sub-kind as the form would.
        Post("id=ID_Trig_" & r & "&Trig_" & r & "=6&SubTrig_" & r & "=-1")
        Post("id=ID_SubTrig_" & r & "&Trig_" & r & "=6&SubTrig_" & r & "=3")
        Post("id=PhoneSelect_" & r & "&Trig_" & r & "=6&SubTrig_" & r & "=3&PhoneSelect_" & r & "=1")
        Assert.True(AlvoTra.Database_Utils.SaveConfigDBReal("phonepage" & RunId & ".json", False, 0))

        ' the next start
        Global_Vars2.EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
        Dim db2 As New JsonDatabase
        Global_Vars2.HSDB = db2
        db2.LoadConfig(folder, True)
        ' The first trigger of the event read back, found by name, must be a phone trigger.
        Dim t = Assert.IsType(Of EvTrig_PHONE)(Global_Vars2.EventManager.GetEvent("Caller id on the page").Triggers.GetAll(0))
        Assert.True(t.TriggerConfigured, "the phone trigger read back is not configured")
        Assert.True(t.EventCheck_From_hspLine(1, hspLine.event_values.EV_CID_AVAILABLE, ""), "the phone trigger read back does not match caller id on its line")
    End Sub

    <Fact>
    Public Sub TheActionsLeftAfterADeleteOnThePageRunAfterTheNextStart()
        Dim folder As String = Global_Utils.FixPath(Global_Vars2.gExePath & "\Data\deleteact" & RunId & ".json")
        Dim db As New JsonDatabase
        Global_Vars2.HSDB = db
        Assert.True(db.LoadConfig(folder, True))
        Dim dvs() As DeviceClass = {EngineHarness.AddDevice("First lamp"), EngineHarness.AddDevice("Second lamp"), EngineHarness.AddDevice("Third lamp")}
        ' Three On actions, one for each lamp, in slots A0, A1 and A2.
        Dim ev = EngineHarness.AddEvent("Three lamps", {New EvTrig_MANUAL}, dvs.Select(Function(d) CType(EngineHarness.DeviceAction(d, "On"), EvAct_BASE)).ToArray)
        ' Deletes slot A1, the second lamp's action; the first and third remain.
        Post("id=DeleteAct_" & ev.evRef.ToString & "_A1&DeleteAct_" & ev.evRef.ToString & "_A1=Submit")
        Assert.True(AlvoTra.Database_Utils.SaveConfigDBReal("deleteact" & RunId & ".json", False, 0))

        ' the next start
        Global_Vars2.EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
        Dim db2 As New JsonDatabase
        Global_Vars2.HSDB = db2
        db2.LoadConfig(folder, True)
        ' Reads a device from the device list by its key, K followed by its reference, so the
        ' values checked are those of the devices as loaded.
        Dim value As Func(Of Integer, Double) = Function(i) CType(Global_Lists.DeviceListSL("K" & dvs(i).HSRef.ToString), DeviceClass).HSdevValue
        Assert.True(Trigger.TriggerEvent_local(Global_Vars2.EventManager.GetEvent("Three lamps").evRef))
        Assert.True(EngineHarness.WaitFor(Function() value(0) = 100 AndAlso value(2) = 100, 10), "the actions left were not read back and run")
        ' The second lamp stays at 0, so the deleted action did not come back from the file.
        Assert.Equal(0, value(1))
    End Sub

    <Fact>
    Public Sub ATriggerWhoseTypeWasChangedShowsItsTypeListToChangeItAgain()
        Dim ev = NewEvent("Type changed twice", {})
        Dim r As String = ev.evRef.ToString & "_G0_T0"
        ' After the kind changes to 2, the answer must still hold the kind list named Trig_ plus
        ' the suffix, so that the kind can be changed again.
        Assert.Contains("name='Trig_" & r & "'", Post("id=ID_Trig_" & r & "&Trig_" & r & "=2"))
        Post("id=ID_Trig_" & r & "&Trig_" & r & "=4")
        ' A second change, to kind 4, must leave the trigger a value-change trigger.
        Assert.Equal(TRIGGER_TYPE.TYPE_VALUE_CHANGE, ev.Triggers.GetAll(0).TriggerType)
    End Sub

    <Fact>
    Public Sub ADeviceTriggerKeepsItsValueListOnceItsDeviceIsChosen()
        Dim d As String = EngineHarness.AddDevice("Switch").HSRef.ToString
        Dim ev = NewEvent("Switch becomes On", {})
        Dim r As String = ev.evRef.ToString & "_G0_T0"
        ' Kind 4 with no sub-kind, then sub-kind 1; choosing the device must answer with the value
        ' list, and posting 100 to it must set Value.
        Post("id=ID_Trig_" & r & "&Trig_" & r & "=4&SubTrig_" & r & "=-1")
        Post("id=ID_SubTrig_" & r & "&Trig_" & r & "=4&SubTrig_" & r & "=1")
        Assert.Contains("name='DeviceValue_" & r & "'", Post("id=DeviceRef_" & r & "&DeviceRef_" & r & "=" & d))
        Post("id=DeviceValue_" & r & "&DeviceValue_" & r & "=100")
        Assert.Equal(100.0, CType(ev.Triggers.GetAll(0), EvTrig_DEVICE_VALUE).Value)
    End Sub

    <Fact>
    Public Sub AnEventsFileThatWillNotReadLeavesTheEventsAsTheyWere()
        Dim ev = NewEvent("Kept through an import", {})
        Dim html As String = Global_Utils.FixPath(Global_Vars2.gExePath & "\html")
        IO.Directory.CreateDirectory(html)
        ' An empty group list and an events file whose text is not JSON, so the import finds its
        ' files but cannot read the events.
        IO.File.WriteAllText(IO.Path.Combine(html, "event_groups.json"), "[]")
        IO.File.WriteAllText(IO.Path.Combine(html, "events.json"), "not events")
        ' Keeps the selected setup tab and the store, restored in Finally, while the page runs
        ' against a new empty JsonDatabase.
        Dim keepTab As String = Global_UtilsHS4.functions.setup_tab_selected_id
        Dim keepDb As JsonDatabase = Global_Vars2.HSDB
        Global_Vars2.HSDB = New JsonDatabase
        Try
            Dim page As New Web_UI_BootstrapDefault(Web_UI_BootstrapDefault.PAGE_NAME)
            Dim st As New StateObject With {.htmlpage = "setup.html", .UserName = "default"}
            ' Switches the setup page to its labs tab before posting the import.
            page.postBackProc(st, "action=change_tab&id=labs")
            page.postBackProc(st, "action=import_events")
        Finally
            Global_UtilsHS4.functions.setup_tab_selected_id = keepTab
            Global_Vars2.HSDB = keepDb
            IO.File.Delete(IO.Path.Combine(html, "event_groups.json"))
            IO.File.Delete(IO.Path.Combine(html, "events.json"))
        End Try
        ' The engine must still hold the very same event object under its reference.
        Assert.Same(ev, Global_Vars2.EventManager.GetEvent(ev.evRef))
    End Sub

End Class
