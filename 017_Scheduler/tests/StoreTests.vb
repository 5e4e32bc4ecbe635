' Builds configurations through the engine's lists and the event manager, saves them with the
' program's own save calls, empties the lists and reads them back through a new JsonDatabase,
' checking that devices, events with their triggers and actions, groups, counters, timers and
' Z-Wave scenes come back unchanged. Each test points Global_Vars2.HSDB at a store of its own over
' a folder named with RunId, so tests and runs do not read each other's files. One test writes an
' .hsd SQLite file through the old store's private Add methods, reached by reflection, and checks
' that loading it fills the live lists and moves the configuration name to .json. The last tests
' check the type check of the events import and the save thread's device pump and stop call.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Data.SQLite
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The configuration store: what the program saves to its JSON files is read back the same on
''' the next start, and an old .hsd configuration (written with the importer's own tables and
''' record code) is imported into the live store.
''' </summary>
Public Class StoreTests

    ''' <summary>
    ''' Names the files of this run apart from those an earlier run left in the program folder.
    ''' </summary>
    Private Shared ReadOnly RunId As String = Guid.NewGuid.ToString("N").Substring(0, 8)

    ''' <summary>
    ''' xUnit makes a new instance for each test, so the engine is started before every test; the
    ''' tests share the global lists, which is why each one first sets HSDB to its own store.
    ''' </summary>
    Public Sub New()
        EngineHarness.StartEngine()
    End Sub

    ''' <summary>
    ''' Makes two events over one new device: "Porch at night", with a 22:15 time trigger, a weekend
    ''' day trigger, a 15-minute recurring trigger and device, run-event and script actions; and
    ''' "Porch above half", with a device-value trigger of subtype 4 on the device at 50 and an Off
    ''' action. Only the first is returned; the second is found again by name after the reload.
    ''' </summary>
    Private Shared Function MakeEvents() As EventClass
        Dim dv = EngineHarness.AddDevice("Porch light")
        Dim t As New EvTrig_TIME
        t.TriggerSubType = 1
        ' The Date literal's time of day is 22:15; the reload check compares only TimeOfDay, so
        ' the date part plays no part.
        t.ev_time = #10:15:00 PM#
        Dim dd As New EvTrig_DATE_DAY
        dd.TriggerSubType = 4
        dd.SetDOW(Global_Enums.HSDAY.Weekends)
        Dim rec As New EvTrig_RECURRING
        rec.TriggerSubType = 1
        rec.RecurringInterval = TimeSpan.FromMinutes(15)
        Dim vt As New EvTrig_DEVICE_VALUE
        vt.TriggerSubType = 4
        vt.ev_trig_dvRef = dv.HSRef
        ' The value goes in as the posted string "50"; the reload check expects it back as the
        ' number 50.0.
        vt.ProcessPostDeviceValue("50")
        Dim run As New EvACT_RUN_EVENT
        run.run_event_ref = 1
        run.Delay_Time = TimeSpan.FromSeconds(30)
        Dim scr As New EvACT_SCRIPT
        ' Path and method are set apart; after the reload Script is expected to read
        ' porch.vb("Main",""), with the folder part of the path gone.
        scr.ScriptFileOnly = "scripts/porch.vb"
        scr.ScriptMethod = "Main"
        Dim ev = EngineHarness.AddEvent("Porch at night", {t, dd}, {EngineHarness.DeviceAction(dv, "On"), run, scr})
        ' Added after AddEvent, so the event ends up with three triggers.
        ev.Triggers.Add(rec, -1)
        Dim ev2 = EngineHarness.AddEvent("Porch above half", {vt}, {EngineHarness.DeviceAction(dv, "Off")})
        Return ev
    End Function

    <Fact>
    Public Sub JsonFilesAreReadBackOnTheNextStart()
        ' The name ends in .json but is used as a folder: the save writes its per-list files
        ' inside it. RunId keeps a folder left by an earlier run from being read as this run's.
        Dim folder As String = Global_Utils.FixPath(Global_Vars2.gExePath & "\Data\roundtrip" & RunId & ".json")
        Dim db As New JsonDatabase
        Global_Vars2.HSDB = db
        ' The folder is new, so this load starts an empty store, and that must count as success.
        Assert.True(db.LoadConfig(folder, True))
        Dim ev = MakeEvents()
        Global_Vars2.EventManager.AddCounter(New clsCOUNTER("Doorbell"))
        Global_Vars2.EventManager.CounterGet("Doorbell").mvarValue = 7
        Dim tm As New clsTIMER("Sprinkler")
        Global_Vars2.EventManager.AddTimer(tm)
        Dim deviceCount As Integer = Global_Lists.DeviceListSL.Count
        Dim eventNames As New List(Of String)
        For Each e As EventClass In Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
            eventNames.Add(e.Name)
        Next

        ' The save is given only the store's name; the five files are then looked for in the
        ' folder built at the top, so both must name the same place.
        Assert.True(AlvoTra.Database_Utils.SaveConfigDBReal("roundtrip" & RunId & ".json", False, 0))
        For Each f As String In {"devices.json", "events.json", "eventgroups.json", "counters.json", "timers.json"}
            Assert.True(File.Exists(Path.Combine(folder, f)), f & " was not written")
        Next

        ' The next start: a new store reads the folder into emptied lists.
        Global_Vars2.EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
        ' Counters and timers are emptied by setting their lists to Nothing, and devices by
        ' clearing DeviceListSL, so every value checked below has to come from the files.
        Global_Vars2.EventManager.DBSetCounters(Nothing)
        Global_Vars2.EventManager.DBSetTimers(Nothing)
        Global_Lists.DeviceListSL.Clear()
        Dim db2 As New JsonDatabase
        Global_Vars2.HSDB = db2
        ' The result of this load is not asserted; the checks after it show whether it worked.
        db2.LoadConfig(folder, True)

        ' Compared with the count before the save, which includes devices added by earlier tests,
        ' not just the one MakeEvents added.
        Assert.Equal(deviceCount, Global_Lists.DeviceListSL.Count)
        Dim names As New List(Of String)
        For Each e As EventClass In Global_Vars2.EventManager.GetEvents("All Groups", "All Types")
            names.Add(e.Name)
        Next
        ' Both lists are sorted first, so the comparison ignores the order GetEvents returns the
        ' events in.
        Assert.Equal(eventNames.OrderBy(Function(s) s), names.OrderBy(Function(s) s))
        Dim back = Global_Vars2.EventManager.GetEvent("Porch at night")
        Assert.NotNull(back)
        ' The event must come back in its group "Tests", which takes both eventgroups.json and the
        ' event's link to its group.
        Assert.Equal("Tests", back.EvGroup.Group)
        Dim trigs = back.Triggers.GetAll
        ' Triggers and actions are found by type and value, not by position, so the order they are
        ' read back in does not matter.
        Assert.Contains(trigs, Function(x) TypeOf x Is EvTrig_TIME AndAlso CType(x, EvTrig_TIME).ev_time.TimeOfDay = New TimeSpan(22, 15, 0))
        Assert.Contains(trigs, Function(x) TypeOf x Is EvTrig_DATE_DAY AndAlso CType(x, EvTrig_DATE_DAY).GetDOW = Global_Enums.HSDAY.Weekends)
        Assert.Contains(trigs, Function(x) TypeOf x Is EvTrig_RECURRING AndAlso CType(x, EvTrig_RECURRING).RecurringInterval = TimeSpan.FromMinutes(15))
        Dim acts = back.Actions.GetAll
        Assert.Contains(acts, Function(x) TypeOf x Is EvACT_DEVICE)
        Assert.Contains(acts, Function(x) TypeOf x Is EvACT_RUN_EVENT AndAlso CType(x, EvACT_RUN_EVENT).Delay_Time = TimeSpan.FromSeconds(30))
        Assert.Contains(acts, Function(x) TypeOf x Is EvACT_SCRIPT AndAlso CType(x, EvACT_SCRIPT).Script = "porch.vb(""Main"","""")")
        ' GetAll(0) is the single trigger of "Porch above half"; both its value and subtype 4 must
        ' survive the save.
        Dim vt = CType(Global_Vars2.EventManager.GetEvent("Porch above half").Triggers.GetAll(0), EvTrig_DEVICE_VALUE)
        Assert.Equal(50.0, vt.Value)
        Assert.Equal(4, vt.TriggerSubType)
        ' The counter was set through mvarValue before the save and is read back through Value: 7
        ' in, 7.0 out.
        Assert.Equal(7.0, Global_Vars2.EventManager.CounterGet("Doorbell").Value)
        Assert.True(Global_Vars2.EventManager.TimerExists("Sprinkler"))
    End Sub

    <Fact>
    Public Sub ZWaveScenesAreReadBackOnTheNextStart()
        Dim folder As String = Global_Utils.FixPath(Global_Vars2.gExePath & "\Data\scenes" & RunId & ".json")
        Dim db As New JsonDatabase
        Global_Vars2.HSDB = db
        Assert.True(db.LoadConfig(folder, True))
        Dim evening As New clsZWScene
        evening.SceneName = "Evening"
        evening.HomeScene = 12
        ' Two comma-separated scene entries; the reload must return this exact string.
        evening.AllSceneData_Set_String("3:1001:40,2:1002:255")
        Dim night As New clsZWScene
        night.SceneName = "Night"
        night.HomeScene = 13
        Global_Lists.ZWaveScenesSL(evening.SceneName) = evening
        Global_Lists.ZWaveScenesSL(night.SceneName) = night
        ' As the Z-Wave code saves a scene, and deletes one.
        Assert.True(Global_Utils.SaveConfigDB("scenes" & RunId & ".json", DBSaveWhat.ZWScenes))
        Assert.True(File.Exists(Path.Combine(folder, "zwscenes.json")), "zwscenes.json was not written")
        ' Night is deleted as the Z-Wave code deletes a scene, after zwscenes.json already held
        ' it; the save below writes the store again, so the file read on reload holds Evening
        ' only.
        Global_Utils.SaveConfigItem(DBSaveWhat.DeleteZWScene, night)
        Assert.True(AlvoTra.Database_Utils.SaveConfigDBReal("scenes" & RunId & ".json", False, 0))

        ' The next start.
        Global_Lists.ZWaveScenesSL.Clear()
        Dim db2 As New JsonDatabase
        Global_Vars2.HSDB = db2
        db2.LoadConfig(folder, True)
        Dim back = Global_Utils.GetZWaveScene("Evening")
        Assert.NotNull(back)
        Assert.Equal(12, back.HomeScene)
        Assert.Equal("3:1001:40,2:1002:255", back.AllSceneData_String)
        ' Night was deleted before the last save, so it must not come back.
        Assert.Null(Global_Utils.GetZWaveScene("Night"))
    End Sub

    ''' <summary>
    ''' Calls an instance method of any visibility by name and takes its Boolean result as success;
    ''' a failure message carries the last 1500 characters of gLogTempData, or all of it if shorter
    ''' (Math.Max gives 0 for a 400-character log), or nothing if the log is Nothing.
    ''' </summary>
    Private Shared Sub CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object)
        Dim m As MethodInfo = target.GetType.GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Dim ok As Boolean = CBool(m.Invoke(target, args))
        Dim log As String = If(Global_Vars2.gLogTempData, "")
        Assert.True(ok, name & " failed: " & log.Substring(Math.Max(0, log.Length - 1500)))
    End Sub

    <Fact>
    Public Sub HsdConfigurationIsImported()
        ' The tables the importer reads and writes, with its own record code filling them.
        Dim file As String = Path.Combine(Global_Vars2.gExePath, "Data", "old" & RunId & ".hsd")
        ' The .hsd file is built from scratch: a one-row Control table with the database version,
        ' and empty Devices, Events, EventGroups, Counters and Timers tables with the columns the
        ' old store's record code fills.
        Using conn As New SQLiteConnection
            conn.ConnectionString = "Data Source=" & file & ";Version=3;"
            conn.Open()
            Using cmd As SQLiteCommand = conn.CreateCommand
                cmd.CommandText =
                    "CREATE TABLE [Control] ([ID] integer PRIMARY KEY, [database_version] integer);" &
                    "INSERT INTO [Control] ([ID],[database_version]) VALUES (1,20130227);" &
                    "CREATE TABLE [Devices] ([ref] integer PRIMARY KEY, [name] text, [location] text, [location2] text, [Last_Change] text, [devValue] real, [devString] text, [object_version] integer, [object_data] blob);" &
                    "CREATE TABLE [Events] ([evref] integer PRIMARY KEY, [name] text, [group] text, [type] text, [object_version] real, [object_data] blob);" &
                    "CREATE TABLE [EventGroups] ([GroupUCASE] text, [Group] text, [object_version] real, [object_data] blob);" &
                    "CREATE TABLE [Counters] ([CounterNameUCASE] text, [CounterName] text, [object_version] real, [object_data] blob);" &
                    "CREATE TABLE [Timers] ([TimerNameUCASE] text, [TimerName] text, [object_version] real, [object_data] blob);"
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The records are written by the old store's own private Add methods, so each row carries
        ' object data in the form the importer reads.
        Dim writer As New AlvoTra.AlvoTrabaseOld
        writer.SetDB(file)
        Dim dv = EngineHarness.AddDevice("Garage door")
        CallPrivate(writer, "DeviceAdd", dv, Nothing)
        Dim vt As New EvTrig_DEVICE_VALUE
        vt.TriggerSubType = 8
        vt.ev_trig_dvRef = dv.HSRef
        Dim ev = EngineHarness.AddEvent("Garage moved", {vt}, {EngineHarness.DeviceAction(dv, "Off")})
        ' The event's group is written before the event, so the Events row names a group the file
        ' holds.
        CallPrivate(writer, "EventGroupAdd", ev.EvGroup)
        CallPrivate(writer, "EventAdd", ev)
        CallPrivate(writer, "CounterAdd", New clsCOUNTER("Garage opens"))
        CallPrivate(writer, "TimerAdd", New clsTIMER("Garage open for"))

        ' The live lists are emptied and gConfigFilename points at the .hsd file, so whatever the
        ' load below puts in the lists comes from the import.
        Global_Vars2.EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
        Global_Lists.DeviceListSL.Clear()
        Global_Vars.gConfigFilename = file
        Dim db As New JsonDatabase
        Global_Vars2.HSDB = db
        Assert.True(db.LoadConfig(file, True), "the .hsd file was not imported")

        ' Devices are keyed by "K" and the reference: reference 42 is found under "K42".
        Assert.NotNull(Global_Lists.DeviceListSL("K" & dv.HSRef.ToString))
        Assert.Equal("Garage door", CType(Global_Lists.DeviceListSL("K" & dv.HSRef.ToString), DeviceClass).HSName)
        Dim back = Global_Vars2.EventManager.GetEvent("Garage moved")
        Assert.NotNull(back)
        Assert.Equal("Tests", back.EvGroup.Group)
        Dim t = Assert.IsType(Of EvTrig_DEVICE_VALUE)(back.Triggers.GetAll(0))
        Assert.Equal(dv.HSRef, t.ev_trig_dvRef)
        Assert.True(Global_Vars2.EventManager.CounterExists("Garage opens"))
        Assert.True(Global_Vars2.EventManager.TimerExists("Garage open for"))
        ' The import moves the configuration to a JSON store folder named after it.
        Assert.EndsWith(".json", Global_Vars.gConfigFilename)
    End Sub

    ''' <summary>
    ''' An events file from outside (the import of the setup page) makes the program's own triggers
    ''' and actions that it names; a type that the program does not store, named in the file, is not
    ''' made and the import fails.
    ''' </summary>
    <Fact>
    Public Sub AnEventsImportMakesOnlyTheTypesTheProgramStores()
        Dim db As New JsonDatabase
        Dim json As String = "[{""Name"":""Imported"",""Actions"":{""mvarActions"":{""K0"":{""$type"":""Scheduler.Classes.EvACT_RUN_EVENT, Scheduler"",""run_event_ref"":1}}}}]"
        ' The $type names EvACT_RUN_EVENT in the Scheduler assembly, so one event comes back with
        ' that action under K0; the second call names System.Text.StringBuilder instead, and the
        ' import must give Nothing, not a list.
        Dim events As List(Of EventClass) = db.ImportEventsFromHS3File(json)
        Assert.Equal("Imported", events.Single.Name)
        Assert.IsType(Of EvACT_RUN_EVENT)(events.Single.Actions.mvarActions("K0"))
        Assert.Null(db.ImportEventsFromHS3File(json.Replace("Scheduler.Classes.EvACT_RUN_EVENT, Scheduler", "System.Text.StringBuilder, mscorlib")))
    End Sub

    ''' <summary>
    ''' A device whose setting changed just before the save thread's device pump (a second after
    ''' the thread starts) is reported at a later pump, not dropped.
    ''' </summary>
    <Fact>
    Public Sub ADeviceSettingChangedJustBeforeThePumpIsReportedLater()
        Dim db As New JsonDatabase
        Global_Vars2.HSDB = db
        Assert.True(db.LoadConfig(Global_Utils.FixPath(Global_Vars2.gExePath & "\Data\pump" & RunId & ".json"), True))
        Dim dv = EngineHarness.AddDevice("Hall lamp")
        Dim saver As Thread = Nothing
        db.SaveItemThreadInit(saver)
        Try
            ' The device is marked as changed (its name) at the current time and queued for
            ' saving; the loop polls every 200 ms for up to 20 s until the save thread has cleared
            ' its change count.
            dv.ChangedSetting("Name")
            dv.SettingChanged_Time = Now
            db.QueueDeviceSave(DBDoWhat.SaveDevice, dv)
            Dim watch = Stopwatch.StartNew
            Do While dv.ChangedSetting_Count > 0 AndAlso watch.ElapsedMilliseconds < 20000
                Thread.Sleep(200)
            Loop
            Assert.Equal(0, dv.ChangedSetting_Count)
        Finally
            ' The save thread is aborted whatever the outcome, so it does not run on into later
            ' tests.
            saver.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the save thread returns once that thread has ended, though it never said so.
    ''' </summary>
    <Fact>
    Public Sub StoppingTheSaveThreadReturnsWhenTheThreadHasDied()
        Dim db As New JsonDatabase
        ' A thread that ends by itself after half a second, handed to the store as its save
        ' thread.
        Dim saver As New Thread(Sub() Thread.Sleep(500))
        saver.Start()
        db.SaveItemThreadInit(saver)
        ' The stop call runs on a pool task so that, if it never returns, the test fails after 10
        ' s instead of hanging.
        Dim stopping = Tasks.Task.Run(Sub() db.StopSaveItemThread(saver))
        Assert.True(stopping.Wait(10000), "StopSaveItemThread still waits for a save thread that has ended")
    End Sub

End Class
