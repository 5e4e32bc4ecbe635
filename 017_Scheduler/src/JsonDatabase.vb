' Keeps the scheduler's configuration as a folder of JSON files (devices, events, event groups,
' counters, timers and Z-Wave scenes) and loads it back into the global lists and EventManager.
' LoadConfig picks the source: it resolves a bare name under the Data folder, imports an existing
' .HSD file through AlvoTra.AlvoTrabaseOld, or reads each JSON file in turn and falls back to its
' .bak copy. Callers queue save requests through the Queue…Save methods. A background thread
' started by SaveItemThreadInit works through those requests, waits up to a minute between batches
' while it checks devices whose settings changed, and saves everything once gInShutDown is set.
' Each writer serializes to a .temp file and reads it back; only when the record count matches
' does it turn the live file into .bak and put the new one in its place. All reads go through one
' binder that limits which types a stored type name may create.
Imports System.IO
Imports System.IO.Compression
Imports System.Threading
Imports Newtonsoft.Json
Imports Scheduler.Classes
Imports Scheduler.AlvoTra
Imports Scheduler.Modules

''' <summary>
''' Holds its folder name and pending-save state per instance, while the data it reads and writes
''' lives in the program's global lists and in EventManager.
''' </summary>
Class JsonDatabase

#Region "Private Variables"

    ''' <summary>
    ''' File names inside the configuration folder; GetDeviceFile and its siblings join them to
    ''' DbFolderPath, and the writers add ".temp" and ".bak" to them for the swap.
    ''' </summary>
    Const DeviceFileName = "devices.json"
    Const EventFileName = "events.json"
    Const EventGroupFileName = "eventgroups.json"
    Const CounterFileName = "counters.json"
    Const TimerFileName = "timers.json"
    Const ZWSceneFileName = "zwscenes.json"
    ''' <summary>
    ''' Distinct pending save requests; AddSaveToQueue never enqueues a value already waiting, and
    ''' the save thread copies and clears the queue under a lock on the queue itself.
    ''' </summary>
    Private _dataEventTasks As Queue(Of DBDoWhat)
    ''' <summary>
    ''' Devices reported through QueueDeviceSave, keyed by reference number; the save thread empties
    ''' it at each check and puts back any device whose change is less than two seconds old.
    ''' </summary>
    Private _updatedDevices As Dictionary(Of Integer, DeviceClass)
    ''' <summary>
    ''' Only the bare, trimmed folder name is stored; the full path is rebuilt on each read of
    ''' DbFolderPath.
    ''' </summary>
    Private _dbFolderName As String = ""
    Private _inConfigSave As Boolean

#End Region

#Region "Thread Data"
    ' Variables for the queued database item save thread.
    Private ShutDown As Boolean
    ''' <summary>
    ''' Held for the whole of WriteEventsToFile, so two event writes never share events.json.temp at
    ''' once; the other files are written without such a lock.
    ''' </summary>
    Private ReadOnly EventWriteLock As New Object

#End Region

#Region "Database Directory"
    ''' <summary>
    ''' The getter rebuilds the path from gExePath on every read: a stored name of "Home.json" gives
    ''' gExePath\Data\Home.json after FixPath. The setter keeps only the trimmed text, so it expects
    ''' a folder name rather than a full path, which would be appended after Data\.
    ''' </summary>
    Private Property DbFolderPath As String
        Get
            Return FixPath($"{gExePath}\Data\{_dbFolderName}")
        End Get
        Set(ByVal value As String)
            _dbFolderName = value.Trim()
        End Set
    End Property

    ''' <summary>
    ''' Changes the folder used by every later read and write; nothing is reloaded, copied or moved.
    ''' </summary>
    Friend Sub UpdateFolderName(newName As String)
        DbFolderPath = newName
    End Sub

#End Region

#Region "Load Database"
    ''' <summary>
    ''' Creates the shared queue and device map on first use; both AddSaveToQueue and
    ''' SaveItemThreadInit call it, so either may be called first.
    ''' </summary>
    Private Sub InitializeQueue()
        If _dataEventTasks Is Nothing Then
            _dataEventTasks = New Queue(Of DBDoWhat)
        End If

        If _updatedDevices Is Nothing Then
            _updatedDevices = New Dictionary(Of Integer, DeviceClass)
        End If
    End Sub

    ''' <summary>
    ''' Loads the configuration named by folderName and returns True on success. A name with no
    ''' slash is taken as relative to gExePath\Data. An existing .HSD file is imported and kept from
    ''' then on as a JSON folder; a .HSD name that isn't an existing file only switches the
    ''' configuration to its JSON folder; any other existing file fails; anything else is read as a
    ''' JSON folder by LoadConfig_HSD.
    ''' </summary>
    Friend Function LoadConfig(ByVal folderName As String, ByVal clear As Boolean) As Boolean
        Dim LCresult As Boolean
        ' Kept paused until a normal return below clears it, so automation doesn't act on
        ' half-loaded lists.
        gAutomationEnginePaused = True

        ' Load_Config loads the database
        ' clear is a boolean. If true, it clears out the DeviceList, etc, and returns to clean.
        ' returns false if error, true if success.
        If (folderName.ToLower().EndsWith(".json")) Then
            ' Could be a json file
            If clear Then
                ' With clear set, the device list and every event are emptied before a .json
                ' configuration is read.
                DV_Request(DeviceList_Request.z_Clear_Device_List, "")
                EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
            End If
            ' A .json name stands for a folder, created here when missing; a failure to create it
            ' is ignored and the load goes on.
            If Not Directory.Exists(folderName) Then
                Try
                    Directory.CreateDirectory(folderName)
                Catch ex As Exception
                End Try
            End If
        End If
        ' Example: "Home.json" becomes gExePath\Data\Home.json after FixPath, while
        ' "D:\cfg\Home.json" is used as given.
        If Not (folderName.Contains("/") Or folderName.Contains("\")) Then
            folderName = FixPath(gExePath & "\Data\" & folderName)
        End If
        ' A path that names an existing file rather than a folder can only be an HSD import; every
        ' other file type fails.
        If File.Exists(folderName) Then
            'file maybe .hsd
            If Path.GetExtension(folderName).ToUpper = ".HSD" Then
                ' On success the configuration moves to a JSON folder named after the current
                ' gConfigFilename with a .json extension, e.g. "Home.hsd" becomes
                ' gExePath\Data\Home.json, and that folder name is saved as the gConfigFilename
                ' setting.
                If ImportHSD(folderName) Then
                    ' success
                    WriteMon("Info", "HSD file " & folderName & " has been imported successfully", "", 0, "HomeSeer", 0, True)
                    gConfigFilename = FixPath(gExePath & "\Data\" & Path.GetFileNameWithoutExtension(gConfigFilename) & ".json")
                    If Not (Directory.Exists(gConfigFilename)) Then
                        Try
                            Directory.CreateDirectory(gConfigFilename)
                            SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                        Catch ex As Exception
                            WriteMon("Error", "Unable to create directory for configuration data: " & ex.Message, "", 0, "HomeSeer", 0, True)
                            Return False
                        End Try
                    Else
                        SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                    End If
                    Dim dbFolder = Path.GetFileName(gConfigFilename)
                    ' Only the folder name is kept, since DbFolderPath puts it back under
                    ' gExePath\Data.
                    DbFolderPath = Path.GetFileName(gConfigFilename)
                    ' The imported data exists only in memory at this point; queuing
                    ' SaveEverything makes the save thread write it out as the JSON files.
                    QueueTask(DBDoWhat.SaveEverything)
                    LCresult = True
                Else
                    'failed
                    WriteMon("Error", "Unable to import HSD database file, see log for errors. File: " & folderName, "", 0, "HomeSeer", 0, True)
                    LCresult = False
                End If
            Else
                'my format?
                WriteMon("Error", "Unable to load configuration data, unknown file: " & gConfigFilename, "", 0, "HomeSeer", 0, True)
                LCresult = False
            End If
            ' The file branch loads categories itself because it returns before the shared code at
            ' the end.
            gCategories.LoadCategories()
            gAutomationEnginePaused = False
            Return LCresult
        Else
            ' A .HSD name that isn't an existing file imports nothing: it only creates the
            ' matching JSON folder and records it as the configuration, leaving the in-memory
            ' lists as they are.
            If Path.GetExtension(folderName).ToUpper = ".HSD" Then
                gConfigFilename = FixPath(gExePath & "\Data\" & Path.GetFileNameWithoutExtension(gConfigFilename) & ".json")
                If Not (Directory.Exists(gConfigFilename)) Then
                    Try
                        Directory.CreateDirectory(gConfigFilename)
                        SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                    Catch ex As Exception
                        WriteMon("Error", "Unable to create directory for configuration data: " & ex.Message, "", 0, "HomeSeer", 0, True)
                        Return False
                    End Try
                Else
                    SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), False, "")
                End If
                Dim dbFolder = Path.GetFileName(gConfigFilename)
                DbFolderPath = Path.GetFileName(gConfigFilename)
                LCresult = True
            Else
                ' Only the last part of the path is passed on, because LoadConfig_HSD and
                ' DbFolderPath build the full path under gExePath\Data themselves; LoadConfig_HSD
                ' then reads that folder's JSON files.
                folderName = Path.GetFileName(folderName)
                LCresult = LoadConfig_HSD(folderName.Trim())
            End If
        End If
        gCategories.LoadCategories()
        ' After a folder load or a .HSD name switch, each device runs CheckInitDevicePriority;
        ' DeviceListSL is a non-generic SortedList, so entries arrive as DictionaryEntry and are
        ' cast.
        Dim en = DeviceListSL.GetEnumerator
        While en.MoveNext
            Dim kvp As DictionaryEntry = CType(en.Current, DictionaryEntry)
            Dim dv As DeviceClass = CType(kvp.Value, DeviceClass)
            dv.CheckInitDevicePriority()
        End While
        gAutomationEnginePaused = False
        Return LCresult
    End Function

    ''' <summary>
    ''' Imports an HSD file through AlvoTra.AlvoTrabaseOld and returns True only when its LoadConfig
    ''' reports success; any exception is swallowed and the function falls through to False.
    ''' </summary>
    Public Function ImportHSD(filename As String) As Boolean
        Try
            Dim db As New AlvoTra.AlvoTrabaseOld
            If db.LoadConfig(filename) Then
                Return True
            End If
        Catch ex As Exception

        End Try
    End Function


    ''' <summary>
    ''' Reads the JSON files of folderName under gExePath\Data into the global lists in a fixed
    ''' order: devices; then every event is removed; then event groups, events, counters, timers and
    ''' Z-Wave scenes. Each part has its own Try, so one unreadable file doesn't stop the others,
    ''' and each falls back to its .bak copy when the main read returns Nothing. It returns True
    ''' once every part has been tried, whatever each one loaded.
    ''' </summary>
    Private Function LoadConfig_HSD(ByVal folderName As String) As Boolean
        Dim result As Boolean = False
        If Not CheckDatabaseIntegrity(FixPath($"{gExePath}\Data\{folderName}")) Then
            WriteMon("Error", "Configuration is corrupt, attempting to restore from backup", "", 0, "HomeSeer", 0, True)
        End If
        ' Must be set before the Get…File calls below, which all resolve against DbFolderPath.
        Me.DbFolderPath = folderName
        Try
            ' Create new sorted list and sync it for devices
            DeviceListSync = New SortedList
            DeviceListSL = SortedList.Synchronized(DeviceListSync)

            ' Get the list of devices from memory, load, then move on to next step
            Dim devices = ReadDevicesFromFile(False, GetDeviceFile)
            If devices Is Nothing Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "BravoBex", "Unable to load devices config file, trying backup")
                devices = ReadDevicesFromFile(True, GetDeviceFile)
            End If
            If Not devices Is Nothing Then
                SyncLock (DeviceListSL)
                    ' Keys are kept exactly as written from DeviceListSL, the "K" plus reference
                    ' form that the save thread looks up; the list is new, so Add meets no
                    ' duplicates.
                    Using sortedDeviceList = devices.GetEnumerator
                        While sortedDeviceList.MoveNext()
                            DeviceListSL.Add(sortedDeviceList.Current.Key, sortedDeviceList.Current.Value)
                        End While
                    End Using
                End SyncLock
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Loaded " & DeviceListSL.Count.ToString & " Devices.")
            End If
        Catch ex As Exception
        End Try

        ' Logic to remove all triggers
        Call EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()

        ' EventGroups - Load
        Try
            Dim eventGroups = ReadEventGroupsFromFile(False, GetEventGroupFile)
            If eventGroups Is Nothing Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "BravoBex", "Unable to load event groups config file, trying backup")
                eventGroups = ReadEventGroupsFromFile(True, GetEventGroupFile)
            End If
            ' Groups are handed to EventManager before the events below are added.
            If Not eventGroups Is Nothing Then EventManager.DBSetGroups(eventGroups.ToArray)
        Catch ex As Exception
        End Try

        ' EventsList - Load
        Try
            Dim eventList = ReadEventsFromFile(False, GetEventFile)
            If eventList Is Nothing Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "BravoBex", "Unable to load events config file, trying backup")
                eventList = ReadEventsFromFile(True, GetEventFile)
            End If
            If Not eventList Is Nothing Then
                ' Events already in EventManager were removed above, so this list replaces them;
                ' each is added through EventManager.AddEvent.
                For Each evt In eventList
                    EventManager.AddEvent(evt)
                Next
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Loaded " & eventList.Count.ToString & " Events.")
            End If
        Catch ex As Exception
        End Try

        ' CountersList - Load
        Try
            ' Counters and timers are handed over as arrays; unlike devices, groups and events, no
            ' "trying backup" message is logged before the .bak is read.
            Dim counters = ReadCountersFromFile(False, GetCounterFile)
            If counters Is Nothing Then
                counters = ReadCountersFromFile(True, GetCounterFile)
            End If
            If Not counters Is Nothing Then
                EventManager.DBSetCounters(counters.ToArray)
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Loaded " & counters.Count.ToString & " Counters.")
            End If
        Catch ex As Exception
        End Try

        ' TimersList - Load
        Try
            Dim timers = ReadTimersFromFile(False, GetTimerFile)
            If timers Is Nothing Then
                timers = ReadTimersFromFile(True, GetTimerFile)
            End If
            If Not timers Is Nothing Then
                EventManager.DBSetTimers(timers.ToArray)
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Loaded " & timers.Count.ToString & " Timers.")
            End If
        Catch ex As Exception
        End Try

        ' Z-Wave scenes - Load
        Try
            Dim scenes = ReadZWScenesFromFile(False, GetZWSceneFile)
            If scenes Is Nothing Then scenes = ReadZWScenesFromFile(True, GetZWSceneFile)
            ' The scene list is cleared even when neither file can be read, then filled keyed by
            ' SceneName, so a later scene of the same name replaces an earlier one.
            SyncLock ZWaveScenesSL.SyncRoot
                ZWaveScenesSL.Clear()
                If scenes IsNot Nothing Then
                    For Each scene In scenes
                        ZWaveScenesSL(scene.SceneName) = scene
                    Next
                End If
            End SyncLock
        Catch ex As Exception
        End Try
        result = True
        Return result
    End Function
#End Region


#Region "Thread Enqueue & Control"
    ''' <summary>
    ''' Starts the save thread when the caller's handle is Nothing or its thread has ended, and
    ''' hands the new thread back through the ByRef parameter; a live thread is left alone, so
    ''' repeated calls start at most one. The thread name carries the start time down to the
    ''' ten-thousandth of a second.
    ''' </summary>
    Friend Sub SaveItemThreadInit(ByRef databaseThread As Thread)
        Dim needsKick As Boolean = False
        InitializeQueue()
        If (databaseThread Is Nothing) Then
            needsKick = True
        ElseIf Not (databaseThread.IsAlive) Then
            needsKick = True
        End If
        If (needsKick) Then
            databaseThread = New Thread(AddressOf SaveItemThreadProc)
            databaseThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Save Items"
            databaseThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Waits for the save thread to finish on its own, polling every 100 ms while
    ''' Application.DoEvents pumps UI messages. The wait ends when the thread sets ShutDown or stops
    ''' running, or after about 300 seconds (the check is &gt; 299). Only then is a thread still
    ''' running aborted. SaveItemThreadProc stops by itself only once gInShutDown is true, so that
    ''' flag needs to be set before this is called.
    ''' </summary>
    Friend Sub StopSaveItemThread(ByRef databaseThread As Thread)
        If databaseThread IsNot Nothing Then
            If databaseThread.IsAlive AndAlso _dataEventTasks IsNot Nothing Then
                Dim watch As New Stopwatch
                watch.Start()
                Do
                    Application.DoEvents()
                    Thread.Sleep(100)
                Loop Until ShutDown OrElse Not databaseThread.IsAlive OrElse watch.Elapsed.TotalSeconds > 299
                watch.Stop()
                If databaseThread IsNot Nothing Then
                    If databaseThread.IsAlive Then
                        Try
                            databaseThread.Abort()
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Queue to Save (API)"
    ''' <summary>
    ''' Accepts only the three device actions: it queues the task and records the device by HSRef
    ''' for the setting-change check in the save thread, and any other action throws. When the
    ''' reference is already recorded, the DeviceClass recorded first stays. HSRef is read from
    ''' device, so a Nothing device throws.
    ''' </summary>
    Friend Sub QueueDeviceSave(ByVal whatToDo As DBDoWhat, ByVal device As DeviceClass)
        Select Case whatToDo
            Case DBDoWhat.SaveDevice, DBDoWhat.SaveDeviceStates, DBDoWhat.DeleteDevice
                AddSaveToQueue(whatToDo)
                SyncLock _updatedDevices
                    If Not _updatedDevices.ContainsKey(device.HSRef) Then
                        _updatedDevices.Add(device.HSRef, device)
                    End If
                End SyncLock
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect devices.")
        End Select
    End Sub

    ''' <summary>
    ''' Queues any action without a check, e.g. SaveEverything or SaveZWScenes, which have no typed
    ''' entry point here.
    ''' </summary>
    Friend Sub QueueTask(ByVal whatToDo As DBDoWhat)
        AddSaveToQueue(whatToDo)
    End Sub

    ''' <summary>
    ''' Accepts the six event and event-group actions; for any of them the save thread writes both
    ''' events.json and eventgroups.json.
    ''' </summary>
    Friend Sub QueueEventSave(ByVal whatToDo As DBDoWhat)
        Select Case whatToDo
            Case DBDoWhat.SaveEvents, DBDoWhat.DeleteEvent, DBDoWhat.SaveEventGroup, DBDoWhat.DeleteEventGroup, DBDoWhat.SaveEventGroups, DBDoWhat.SaveEventTypes
                AddSaveToQueue(whatToDo)
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect events.")
        End Select
    End Sub

    Friend Sub QueueCounterSave(ByVal whatToDo As DBDoWhat)
        Select Case whatToDo
            Case DBDoWhat.SaveCounter, DBDoWhat.DeleteCounter
                AddSaveToQueue(whatToDo)
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect counters.")
        End Select
    End Sub

    ''' <summary>
    ''' DeleteDevice is also accepted here, but the save thread handles it as a write of the device
    ''' file, not of the timers.
    ''' </summary>
    Friend Sub QueueTimerSave(ByVal whatToDo As DBDoWhat)
        Select Case whatToDo
            Case DBDoWhat.SaveTimer, DBDoWhat.DeleteTimer, DBDoWhat.DeleteDevice
                AddSaveToQueue(whatToDo)
            Case Else
                Throw New Exception($"Cannot execute requested action {whatToDo.ToString} because it does not effect timers.")
        End Select
    End Sub

    ''' <summary>
    ''' Adds the action only when it isn't already waiting, so ten SaveDevice calls before the
    ''' thread runs give one write. Each write stores the whole collection, so merging repeats loses
    ''' no change.
    ''' </summary>
    Private Sub AddSaveToQueue(ByVal whatToDo As DBDoWhat)
        InitializeQueue()
        SyncLock _dataEventTasks
            If Not _dataEventTasks.Contains(whatToDo) Then
                _dataEventTasks.Enqueue(whatToDo)
            End If
        End SyncLock
    End Sub
#End Region

#Region "Thread Process"
    ''' <summary>
    ''' Body of the save thread. It works from copiedQueue, a snapshot of the shared queue, and
    ''' takes one task per pass, writing the whole file that task touches. When the snapshot is
    ''' empty it waits up to 60 seconds, checking changed devices about every ten seconds. It then
    ''' takes a new snapshot, clears the shared queue, and passes counters and timers to
    ''' DoDBConfigItem. Once gInShutDown is set it saves everything, sets ShutDown and ends.
    ''' </summary>
    Private Sub SaveItemThreadProc()
        Dim watch As New Stopwatch
        Dim thisTask As DBDoWhat
        Dim itemSaved As Boolean = False
        Dim copiedQueue As Queue(Of DBDoWhat)
        SyncLock _dataEventTasks
            copiedQueue = New Queue(Of DBDoWhat)(_dataEventTasks)
        End SyncLock
        Try
            Do
                ' While gPauseSystem is set nothing is written or checked; the flag is looked at
                ' again every five seconds.
                If gPauseSystem Then
                    Thread.Sleep(5000)
                    Continue Do
                End If
                If copiedQueue.Count > 0 Then
                    Try
                        thisTask = copiedQueue.Dequeue

                        ' With gInShutDown set, the task just taken is not run alone: everything
                        ' is written once and the thread ends, so tasks still in the snapshot are
                        ' covered by that full save.
                        If Not gInShutDown Then
                            ' Only save devices when not shutting down
                            itemSaved = True
                            Select Case thisTask
                                Case DBDoWhat.SaveDevice, DBDoWhat.SaveDeviceStates, DBDoWhat.DeleteDevice
                                    itemSaved = WriteDevicesToFile()
                                Case DBDoWhat.SaveEvents, DBDoWhat.SaveEventGroup, DBDoWhat.SaveEventGroups, DBDoWhat.SaveEventTypes, DBDoWhat.DeleteEventGroup, DBDoWhat.DeleteEvent
                                    ' Uses And, not AndAlso, so both sides are evaluated and the
                                    ' groups file is written even when the events write fails.
                                    itemSaved = WriteEventsToFile(False) And WriteEventGroupsToFile(False)
                                Case DBDoWhat.SaveCounter, DBDoWhat.DeleteCounter
                                    itemSaved = WriteCountersToFile
                                Case DBDoWhat.SaveTimer, DBDoWhat.DeleteTimer
                                    itemSaved = WriteTimersToFile
                                Case DBDoWhat.SaveZWScenes
                                    itemSaved = WriteZWScenesToFile()
                                Case DBDoWhat.SaveEverything
                                    itemSaved = SaveEverything()
                            End Select
                            ' Writers log their own error before returning False; this adds one
                            ' general line on top.
                            If Not itemSaved Then
                                WriteMon("Error", "Unknown error while saving database", "", 0, "HomeSeer", 0, True)
                            End If
                        Else
                            itemSaved = SaveEverything()
                            ShutDown = True
                            Exit Do
                        End If
                    Catch ex As Exception
                        WriteMon("Error", "Saving database: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    End Try
                ElseIf gInShutDown Then
                    ' With the snapshot empty at shutdown, the thread ends here without a further
                    ' save.
                    ShutDown = True
                    Exit Do
                End If

                ' Reached with tasks left in the snapshot only to skip the wait: the outer loop
                ' then goes straight to the next task.
                If copiedQueue.Count <= 0 Then
                    If watch Is Nothing Then
                        watch = New Stopwatch
                    End If
                    watch.Reset()
                    watch.Start()
                    ' The counter starts at 10, so the first device check runs after the first
                    ' one-second sleep and then after every tenth sleep: about at 1, 11, 21, 31,
                    ' 41 and 51 seconds, until the stopwatch passes 60 000 ms or gInShutDown is
                    ' set.
                    Dim lastDevQueuePump = 10
                    Do
                        ' Shutdown cuts the wait short so the outer loop can reach the final save.
                        If gInShutDown Then Exit Do
                        If watch.ElapsedMilliseconds > 60000 Then
                            watch.Stop()
                            Exit Do
                        End If
                        Thread.Sleep(1000)
                        lastDevQueuePump += 1
                        If lastDevQueuePump >= 10 Then
                            lastDevQueuePump = 0
                            Try

                                If _updatedDevices IsNot Nothing AndAlso _updatedDevices.Count > 0 Then
                                    ' Loop through list of devices changed.
                                    Dim devicesToBeChecked As Dictionary(Of Integer, DeviceClass)
                                    ' The map is copied and cleared under its lock, so
                                    ' QueueDeviceSave calls made during the checks land in the
                                    ' next round instead of being lost.
                                    SyncLock _updatedDevices
                                        devicesToBeChecked = New Dictionary(Of Integer, DeviceClass)(_updatedDevices)
                                        _updatedDevices.Clear()
                                    End SyncLock
                                    For Each kvp As KeyValuePair(Of Integer, DeviceClass) In devicesToBeChecked
                                        Try
                                            ' The lookup uses the DeviceListSL key form, "K" plus
                                            ' the reference, e.g. "K42" for reference 42; a device
                                            ' no longer in the list is dropped from the checks.
                                            If DeviceListSL.ContainsKey($"K{kvp.Key}") Then
                                                Dim dv = DirectCast(DeviceListSL("K" & kvp.Key.ToString), DeviceClass)
                                                If dv IsNot Nothing Then
                                                    If dv.ChangedSetting_Count() > 0 Then
                                                        ' A change is reported only after it has stood for
                                                        ' two seconds (more than 1999 ms since
                                                        ' SettingChanged_Time). A newer change puts the
                                                        ' device back in the map for the next check about
                                                        ' ten seconds later, so a burst of edits gives one
                                                        ' report.
                                                        If Now.Subtract(dv.SettingChanged_Time).TotalMilliseconds > 1999 Then
                                                            ' ChangedSetting_Process supplies the reason text
                                                            ' passed on; DeviceSettingChanged does nothing when
                                                            ' it is empty.
                                                            Dim why = dv.ChangedSetting_Process
                                                            DeviceSettingChanged(dv, why)
                                                        Else
                                                            ' Too new: checked again at the next pump.
                                                            SyncLock _updatedDevices
                                                                _updatedDevices(kvp.Key) = kvp.Value
                                                            End SyncLock
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Catch exx As Exception
                                            WriteMon("Error", $"Error while sending device update event for ref {kvp.Key} : {exx.Message}", "", 0, "HomeSeer", 0, True)
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception
                                WriteMon("Error", $"Error while sending device update events : {ex.Message}", "", 0, "HomeSeer", 0, True)
                                fDEBUG_DATABASE("Exception in DeviceSettingChanged of SaveItemThreadProc: " & ex.Message)
                            End Try
                        End If
                    Loop
                    ' The new snapshot replaces the empty one and the shared queue is emptied, so
                    ' each waiting request is taken once per cycle.
                    SyncLock _dataEventTasks
                        copiedQueue = New Queue(Of DBDoWhat)(_dataEventTasks)
                        _dataEventTasks.Clear()
                    End SyncLock
                    ' Outside shutdown, counters and timers are passed to DoDBConfigItem after
                    ' every wait, whether or not they were queued.
                    If Not gInShutDown Then
                        DoDBConfigItem(DBDoWhat.SaveCounter, gConfigFilename, 0)
                        DoDBConfigItem(DBDoWhat.SaveTimer, gConfigFilename, 0)
                    End If
                End If

            Loop
        Catch ex As ThreadAbortException
        Catch ex As Exception
            ' An abort from StopSaveItemThread ends the thread quietly; any other exception is
            ' logged twice and ends the thread, after which nothing queued is written until
            ' SaveItemThreadInit starts a new one.
            fDEBUG_DATABASE("Exception in SaveItemThreadProc: " & ex.Message)
            WriteMon("Error", "The database save item thread has experienced an exception and is shut down - " & "it may be necessary to restart the program: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub
#End Region

#Region "Utility Functions"
    ''' <summary>
    ''' Reports a batch of setting changes of a device (the names ChangedSetting queued, comma
    ''' separated) as a configuration change, and queues the device file to be written.
    ''' </summary>
    Private Sub DeviceSettingChanged(ByVal dv As DeviceClass, ByVal why As String)
        ' Both a device and a reason are needed; when either is missing nothing is reported or
        ' queued.
        If dv Is Nothing OrElse String.IsNullOrEmpty(why) Then Exit Sub
        SetConfigChangeEvent(ConfigChangeType.change_device, 0, dv.HSRef, Delete_Add_Change.Change, why)
        AddSaveToQueue(DBDoWhat.SaveDevice)
    End Sub

    ''' <summary>
    ''' Forgets the Z-Wave scene of that name (Global_Lists.ZWaveScenesSL) and queues the scene file
    ''' to be written.
    ''' </summary>
    Friend Sub DeleteZWScene(ByVal SceneName As String)
        ' An empty or Nothing name does nothing, and the file is not queued.
        If String.IsNullOrEmpty(SceneName) Then Exit Sub
        SyncLock ZWaveScenesSL.SyncRoot
            ' Walks backwards so RemoveAt doesn't shift entries not yet visited. Every key that
            ' matches after trimming, ignoring case, is removed: "Porch " and "porch" both match
            ' "PORCH".
            For i As Integer = ZWaveScenesSL.Count - 1 To 0 Step -1
                If String.Equals(CStr(ZWaveScenesSL.GetKey(i)).Trim, SceneName.Trim, StringComparison.OrdinalIgnoreCase) Then ZWaveScenesSL.RemoveAt(i)
            Next
        End SyncLock
        AddSaveToQueue(DBDoWhat.SaveZWScenes)
    End Sub

    Private Function CheckDatabaseIntegrity(ByVal dbPath As String) As Boolean
        Return True
    End Function

    Private Function InitializeNewDbFiles() As Boolean
    End Function

    ''' <summary>
    ''' Directory.CreateDirectory does nothing for a folder that already exists, so this returns
    ''' True for one already there; the result comes from Directory.Exists, and an error is logged
    ''' and gives False.
    ''' </summary>
    Private Function CreateDataDirIfNotExist(ByVal folderName As String) As Boolean
        Try

            Call Directory.CreateDirectory(folderName)

            'means working
            Return Directory.Exists(folderName)

        Catch ex As Exception
            WriteMon("Error", $"Error while creating database directory : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every file now, on the caller's thread (Database_Utils.SaveConfigDBReal).
    ''' </summary>
    Friend Function SaveNow() As Boolean
        ' Runs on the caller's thread, apart from the save queue.
        Return SaveEverything()
    End Function

    ''' <summary>
    ''' Writes the six files in turn; the results are not combined, so it returns True even when a
    ''' write failed and logged. A writer that fails still leaves its previous file in place.
    ''' </summary>
    Private Function SaveEverything() As Boolean
        WriteDevicesToFile()
        WriteEventsToFile(False)
        WriteEventGroupsToFile(False)
        WriteCountersToFile()
        WriteTimersToFile()
        WriteZWScenesToFile()
        Return True
    End Function

    ''' <summary>
    ''' Checks a folder name and makes it the current database folder. A Nothing or blank name
    ''' returns False and changes nothing. With checkIntegrity set, the folder under gExePath is
    ''' checked and created when the check fails; a failure to create returns False before
    ''' DbFolderPath changes.
    ''' </summary>
    Friend Function CheckCreateDb(ByVal folderName As String, Optional ByVal checkIntegrity As Boolean = False) As Boolean
        ' The ?. keeps a Nothing name as Nothing, so the next test covers both Nothing and blank.
        Dim workingFolderName As String = folderName?.Trim()

        If String.IsNullOrEmpty(workingFolderName) Then
            Return False
        End If
        Try
            Dim dbFullpath As String = FixPath($"{gExePath}\{workingFolderName}")
            If checkIntegrity Then
                If Not CheckDatabaseIntegrity(dbFullpath) Then
                    ' DB structure is broken or missing
                    If Not CreateDataDirIfNotExist(dbFullpath) Then
                        ' Cannot create database structure. 
                        Return False
                    End If
                End If
            End If
            DbFolderPath = workingFolderName
            Return True
        Catch ex As Exception
            fDEBUG_DATABASE("Exception in Check_Create_DB: " & ex.Message)
            Return False
        End Try
    End Function

    Private Function BackupDb(ByVal dbFullPath As String, ByVal appendText As String) As Boolean

        Try

            Dim dsParent As DirectoryInfo

            If Not Directory.Exists(dbFullPath) Then
                'nothing to back up
                Return True
            End If

            'get parent folder
            dsParent = Directory.GetParent(dbFullPath)
            Call File.Move(dbFullPath, "")

            Return True

        Catch exx As Exception
            fDEBUG_DATABASE($"Exception backing up database: {exx.Message}")
            Return False

        End Try
    End Function
#End Region

#Region "Devices File"

    ''' <summary>
    ''' Joins the folder, DbFolderPath when none is given, with devices.json. Every device read and
    ''' write calls this again, so a change of folder takes effect at once.
    ''' </summary>
    Private Function GetDeviceFile(Optional ByVal folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{DeviceFileName}")
    End Function

    ''' <summary>
    ''' Converts every device in DeviceListSL to a JsonDevice under the list's lock, then writes
    ''' them. A device that fails to convert is logged and left out, so the file can hold fewer
    ''' devices than memory.
    ''' </summary>
    Private Function WriteDevicesToFile() As Boolean
        Dim devicesJson As New SortedList(Of String, JsonDevice)
        SyncLock (DeviceListSL)
            For Each kvp As DictionaryEntry In DeviceListSL
                Try
                    devicesJson.Add(CStr(kvp.Key), New JsonDevice(CType(kvp.Value, DeviceClass)))
                Catch ex As Exception
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, "BravoBex", "Unable to save device with ref: " & kvp.Key.ToString & " : " & ex.Message)
                End Try
            Next
        End SyncLock
        Return WriteDevicesToFile(devicesJson)
    End Function

    ''' <summary>
    ''' Writes the device file by temp and swap. Example: 120 devices are serialized to
    ''' devices.json.temp and read back; if 120 come back, devices.json.bak is deleted, devices.json
    ''' becomes the new .bak and the .temp becomes devices.json. If fewer come back, the .temp is
    ''' left and devices.json is untouched, and the result is still True. An empty or Nothing list
    ''' writes nothing and returns True, leaving the old file.
    ''' </summary>
    Private Function WriteDevicesToFile(devices As SortedList(Of String, JsonDevice)) As Boolean
        If devices Is Nothing OrElse devices.Count = 0 Then Return True
        Try
            If gInShutDown Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Saving " & devices.Count.ToString & " devices...")
            End If
            Dim output As String = Me.SerializeToJsonObject(devices)
            ' SerializeToJsonObject returns "" on failure, which skips the write and keeps the
            ' current file.
            If Not output = "" Then
                Dim deviceFile As String = GetDeviceFile() & ".temp"
                File.WriteAllText(deviceFile, output)
                Dim testDevices = ReadDevicesFromFile(False, deviceFile)
                If devices.Count = testDevices.Count Then
                    ' file contains correct number of records, move it.
                    Dim deviceFileBak As String = GetDeviceFile() & ".bak"
                    Try
                        ' Failures of these two steps are ignored, as on the first save when no
                        ' devices.json exists yet. File.Move won't overwrite, so both names are
                        ' cleared before the final move.
                        File.Delete(deviceFileBak)
                    Catch ex As Exception
                    End Try
                    Try
                        File.Move(GetDeviceFile(), deviceFileBak)
                    Catch ex As Exception
                    End Try
                    File.Move(deviceFile, GetDeviceFile())
                End If
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing devices.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads devices.json, or its .bak when UseBackup is set, and converts each JsonDevice back to
    ''' a DeviceClass under the same key. It returns Nothing for a missing file or any error, which
    ''' LoadConfig_HSD takes as the sign to try the backup.
    ''' </summary>
    Private Function ReadDevicesFromFile(ByVal UseBackup As Boolean, ByVal devices_file As String) As SortedList(Of String, DeviceClass)
        Dim loadFile As String
        If UseBackup Then
            loadFile = devices_file & ".bak"
        Else
            loadFile = devices_file
        End If
        If Not File.Exists(loadFile) Then
            Return Nothing
        End If
        ' loadFile should exist at this point.
        Try
            Dim devices As New SortedList(Of String, DeviceClass)
            Dim devicesLoadString As String
            devicesLoadString = File.ReadAllText(loadFile)
            ' Bad JSON makes DeserializeFromJsonString log and return Nothing; the loop below then
            ' throws, and the catch returns Nothing.
            Dim devicesLoadList = Me.DeserializeFromJsonString(Of SortedList(Of String, JsonDevice))(devicesLoadString)
            For Each kvp In devicesLoadList
                devices.Add(kvp.Key, kvp.Value.GetDeviceClass)
            Next
            Return devices
        Catch ex As Exception
            WriteMon("Error", $"Error while reading devices.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Events File"

    ''' <summary>
    ''' Same pattern as GetDeviceFile, for events.json.
    ''' </summary>
    Private Function GetEventFile(Optional ByVal folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{EventFileName}")
    End Function

    Private Function GetEventGroupFile(Optional ByVal folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{EventGroupFileName}")
    End Function

    ''' <summary>
    ''' Copies every event from EventManager across all groups and types. With inShutdown set it
    ''' first clears the edit and new marks on each event and on each of its triggers and actions.
    ''' Callers in this class pass False.
    ''' </summary>
    Private Function WriteEventsToFile(Optional ByVal inShutdown As Boolean = False) As Boolean
        Dim events As New List(Of EventClass)(EventManager.GetEvents("All Groups", "All Types"))
        If inShutdown Then
            For Each evt As EventClass In events
                evt.Misc_Clear(evMISC.EDIT_ALL)
                If evt.Triggers IsNot Nothing Then
                    For Each trigger As EvTrig_BASE In evt.Triggers.GetAll
                        If trigger IsNot Nothing Then
                            trigger.Misc_Clear(evTrigMISC.EDIT_TRIGGER)
                            trigger.Misc_Clear(evTrigMISC.NEW_TRIGGER)
                        End If
                    Next
                End If
                If evt.Actions IsNot Nothing Then
                    For Each action As EvAct_BASE In evt.Actions.GetAll
                        If action IsNot Nothing Then
                            action.Misc_Clear(evActMISC.EDIT_ACTION)
                            action.Misc_Clear(evActMISC.NEW_ACTION)
                        End If
                    Next
                End If
            Next
        End If
        Return WriteEventsToFile(events)
    End Function

    ''' <summary>
    ''' Writes events while holding EventWriteLock. Unlike the other writers, it serializes straight
    ''' to a file through the streaming path of SerializeToJsonObject. That path writes
    ''' events.json.temp.new, turns it into events.json.temp and keeps the previous .temp as
    ''' events.json.temp.bak. The .temp is then read back and swapped in as the other files are when
    ''' the count matches. An empty list writes nothing.
    ''' </summary>
    Private Function WriteEventsToFile(eventList As List(Of EventClass)) As Boolean
        If eventList Is Nothing Or eventList.Count = 0 Then Return True
        SyncLock EventWriteLock
            Try
                If gInShutDown Then
                    WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Saving " & eventList.Count.ToString & " events...")
                End If
                Dim eventFile As String = GetEventFile() & ".temp"
                Me.SerializeToJsonObject(eventList, eventFile)
                Dim testEvents = ReadEventsFromFile(False, eventFile)
                If testEvents.Count = eventList.Count Then
                    ' file contains correct number of records, rename it.
                    Dim EventFileBak As String = GetEventFile() & ".bak"
                    Try
                        File.Delete(EventFileBak)
                    Catch ex As Exception
                    End Try
                    Try
                        File.Move(GetEventFile(), EventFileBak)
                    Catch ex As Exception
                    End Try
                    File.Move(eventFile, GetEventFile())
                End If
                Return True
            Catch ex As Exception
                WriteMon("Error", $"Error while writing events.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Parses a JSON array of events from a string with the same type limits as the files; bad
    ''' input is logged and gives Nothing.
    ''' </summary>
    Public Function ImportEventsFromHS3File(ByVal json As String) As List(Of EventClass)
        Try
            Try
                Return Me.DeserializeFromJsonString(Of List(Of EventClass))(json)
            Catch ex As Exception
                WriteMon("Error", $"Error while reading events.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
                Return Nothing
            End Try
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Reads events one at a time with a streaming JsonTextReader rather than in a single call, so
    ''' one event that fails to deserialize is logged and skipped while the rest load. It returns
    ''' Nothing only for a missing file or an error outside a single event.
    ''' </summary>
    Private Function ReadEventsFromFile(ByVal UseBackup As Boolean, ByVal event_file As String) As List(Of EventClass)
        Dim loadFile As String
        If UseBackup Then
            loadFile = event_file & ".bak"
        Else
            loadFile = event_file
        End If
        If Not File.Exists(loadFile) Then
            Return Nothing
        End If
        ' loadFile should exist at this point.
        Try
            Dim eventFile As New List(Of EventClass)
            Dim item As EventClass = Nothing

            ' Set up with the same $type handling and StoredTypes binder as
            ' DeserializeFromJsonString, so trigger and action subclasses come back as the types
            ' named in the file.
            Dim serializer As JsonSerializer = New JsonSerializer()
            serializer.TypeNameHandling = TypeNameHandling.Auto
            serializer.SerializationBinder = StoredTypes
            Using sr As StreamReader = New StreamReader(loadFile)
                Using reader As JsonTextReader = New JsonTextReader(sr)
                    While reader.Read()
                        ' Only the contents of a JSON array are read; tokens outside an array are
                        ' passed over.
                        If reader.TokenType = JsonToken.StartArray Then
                            ' Loop through the data until we're done with the file
                            While reader.Read()
                                If reader.TokenType = JsonToken.EndArray Then
                                    Exit While
                                ElseIf reader.TokenType = JsonToken.StartObject Then
                                    Try
                                        ' Reset first so that a failed deserialize leaves Nothing
                                        ' rather than the previous event, which would otherwise be
                                        ' added a second time.
                                        item = Nothing
                                        item = serializer.Deserialize(Of EventClass)(reader)
                                        Try
                                            If item.Actions IsNot Nothing Then
                                                For i As Integer = 0 To item.Actions.mvarActions.Count - 1
                                                    Dim action As EvAct_BASE = item.Actions.mvarActions(i)
                                                    If action IsNot Nothing Then
                                                        If action.Action_Type = ACTION_TYPE.ACTION_SCRIPT Then
                                                            Dim actionScript As EvACT_SCRIPT = action
                                                            ' Script actions keep only the file name of their
                                                            ' script: "scripts\lights.vb" becomes "lights.vb".
                                                            ' Scripts starting with "&" are left as written, and
                                                            ' an error in this step is ignored while the event
                                                            ' is still kept.
                                                            If actionScript.mvarScript IsNot Nothing AndAlso Not actionScript.mvarScript.Trim.StartsWith("&") Then
                                                                If actionScript.mvarScript.Contains("/") Or actionScript.mvarScript.Contains("\") Then
                                                                    actionScript.mvarScript = Path.GetFileName(actionScript.mvarScript)
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    Catch ex As Exception
                                        WriteMon("Error", $"Error while reading event from events.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
                                    End Try

                                    If item IsNot Nothing Then
                                        eventFile.Add(item)
                                    Else
                                        WriteMon("Error", "An event could not be read from events.json, skipping...", "", 0, "HomeSeer", 0, True)
                                    End If
                                End If
                            End While
                        End If
                    End While
                End Using
            End Using
            Return eventFile
        Catch ex As Exception
            WriteMon("Error", $"Error while reading events.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Event Groups File"

    ''' <summary>
    ''' Copies every group from EventManager. With inShutdown set it also removes orphan groups from
    ''' EventManager and clears the new and edit marks on each group's global conditions and
    ''' actions. Callers in this class pass False.
    ''' </summary>
    Private Function WriteEventGroupsToFile(Optional ByVal inShutdown As Boolean = False) As Boolean
        Dim eventGroups As New List(Of EventGroup)(EventManager.DBGetGroups())
        If inShutdown Then
            If EventManager IsNot Nothing Then
                EventManager.RemoveOrphanGroups()
            End If
            For Each grp As EventGroup In eventGroups
                If grp IsNot Nothing Then
                    If grp.GlobalConditions IsNot Nothing Then
                        For Each trigger As EvTrig_BASE In grp.GlobalConditions.GetAll
                            If trigger IsNot Nothing Then
                                trigger.Misc_Clear(evTrigMISC.NEW_TRIGGER)
                                trigger.Misc_Clear(evTrigMISC.EDIT_TRIGGER)
                            End If
                        Next
                    End If
                    If grp.GlobalActions IsNot Nothing Then
                        For Each action As EvAct_BASE In grp.GlobalActions.GetAll
                            If action IsNot Nothing Then
                                action.Misc_Clear(evActMISC.NEW_ACTION)
                                action.Misc_Clear(evActMISC.EDIT_ACTION)
                            End If
                        Next
                    End If
                End If
            Next
        End If
        Return WriteEventGroupsToFile(eventGroups)
    End Function

    ''' <summary>
    ''' Same temp, read-back and swap as the device file, for eventgroups.json; an empty list writes
    ''' nothing and returns True.
    ''' </summary>
    Private Function WriteEventGroupsToFile(eventGroupList As List(Of EventGroup)) As Boolean
        If eventGroupList Is Nothing Or eventGroupList.Count = 0 Then Return True
        Try
            Dim output As String = Me.SerializeToJsonObject(eventGroupList)
            If Not output = "" Then
                Dim eventGroupFile As String = GetEventGroupFile() & ".temp"
                File.WriteAllText(eventGroupFile, output)
                Dim testEventGroups = ReadEventGroupsFromFile(False, eventGroupFile)
                If testEventGroups.Count = eventGroupList.Count Then
                    ' file contains correct number of records, rename it.
                    Dim EventGroupFileBak As String = GetEventGroupFile() & ".bak"
                    Try
                        File.Delete(EventGroupFileBak)
                    Catch ex As Exception
                    End Try
                    Try
                        File.Move(GetEventGroupFile(), EventGroupFileBak)
                    Catch ex As Exception
                    End Try
                    File.Move(eventGroupFile, GetEventGroupFile())
                End If
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing eventgroups.bson : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses event groups from a JSON string with the settings used for the files; any failure
    ''' gives Nothing.
    ''' </summary>
    Public Function ImportEventGroupsFromCYNOREL(ByVal json As String) As List(Of EventGroup)
        Try
            Return Me.DeserializeFromJsonString(Of List(Of EventGroup))(json)
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Reads eventgroups.json, or its .bak, in one deserialize; a missing or unreadable file gives
    ''' Nothing.
    ''' </summary>
    Private Function ReadEventGroupsFromFile(ByVal UseBackup As Boolean, ByVal groups_file As String) As List(Of EventGroup)
        Dim loadFile As String
        If UseBackup Then
            loadFile = groups_file & ".bak"
        Else
            loadFile = groups_file
        End If
        If Not File.Exists(loadFile) Then
            Return Nothing
        End If
        ' loadFile should exist at this point.
        Try
            Dim eventGroupsLoadString As String
            eventGroupsLoadString = File.ReadAllText(loadFile)
            Return Me.DeserializeFromJsonString(Of List(Of EventGroup))(eventGroupsLoadString)
        Catch ex As Exception
            WriteMon("Error", $"Error while reading eventgroups.bson : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try
    End Function
#End Region

#Region "Counters File"
    ''' <summary>
    ''' Same pattern as GetDeviceFile, for counters.json.
    ''' </summary>
    Private Function GetCounterFile(Optional ByVal folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{CounterFileName}")
    End Function

    ''' <summary>
    ''' At shutdown EventManager.CheckSpecialTriggers runs before the counters are taken. A Nothing
    ''' counter collection returns True with no write; otherwise the counters are copied into a new
    ''' list before writing.
    ''' </summary>
    Private Function WriteCountersToFile() As Boolean
        If gInShutDown Then
            If EventManager IsNot Nothing Then EventManager.CheckSpecialTriggers()
        End If
        Dim counterList As List(Of clsCOUNTER)
        If EventManager.GetCounters Is Nothing Then Return True
        counterList = New List(Of clsCOUNTER)(EventManager.GetCounters)
        Return WriteCountersToFile(counterList)
    End Function

    ''' <summary>
    ''' Same swap pattern for counters.json, except that an empty list is still written: "[]" reads
    ''' back as zero counters, matches, and replaces the file, so removing the last counter empties
    ''' it.
    ''' </summary>
    Private Function WriteCountersToFile(ByVal counters As List(Of clsCOUNTER)) As Boolean
        If counters Is Nothing Then Return True
        Try
            If gInShutDown Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Saving " & counters.Count.ToString & " counters...")
            End If
            Dim output As String = Me.SerializeToJsonObject(counters)
            If Not output = "" Then
                Dim counterFile As String = GetCounterFile() & ".temp"
                File.WriteAllText(counterFile, output)
                Dim testCounters = ReadCountersFromFile(False, counterFile)
                If counters.Count = testCounters.Count Then
                    ' file contains correct number of records, move it.
                    Dim counterFileBak As String = GetCounterFile() & ".bak"
                    Try
                        File.Delete(counterFileBak)
                    Catch ex As Exception
                    End Try
                    Try
                        File.Move(GetCounterFile(), counterFileBak)
                    Catch ex As Exception
                    End Try
                    File.Move(counterFile, GetCounterFile())
                End If
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads counters.json, or its .bak, in one deserialize; a missing or unreadable file gives
    ''' Nothing.
    ''' </summary>
    Private Function ReadCountersFromFile(ByVal UseBackup As Boolean, ByVal CountersFile As String) As List(Of clsCOUNTER)
        Dim loadFile As String
        If UseBackup Then
            loadFile = CountersFile & ".bak"
        Else
            loadFile = CountersFile
        End If
        If Not File.Exists(loadFile) Then
            Return Nothing
        End If
        ' loadFile should exist at this point.
        Try
            Dim countersLoadString As String
            Dim counters As List(Of clsCOUNTER)
            countersLoadString = File.ReadAllText(loadFile)
            counters = Me.DeserializeFromJsonString(Of List(Of clsCOUNTER))(countersLoadString)
            Return counters
        Catch ex As Exception
            WriteMon("Error", $"Error while reading counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Timers File"
    ''' <summary>
    ''' Same pattern as GetDeviceFile, for timers.json.
    ''' </summary>
    Private Function GetTimerFile(Optional ByVal folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{TimerFileName}")
    End Function

    ''' <summary>
    ''' Same steps as WriteCountersToFile, for the timers EventManager holds.
    ''' </summary>
    Private Function WriteTimersToFile() As Boolean
        If gInShutDown Then
            If EventManager IsNot Nothing Then EventManager.CheckSpecialTriggers()
        End If
        Dim timerList As List(Of clsTIMER)
        If EventManager.GetTimers Is Nothing Then Return True
        timerList = New List(Of clsTIMER)(EventManager.GetTimers)
        Return WriteTimersToFile(timerList)
    End Function

    ''' <summary>
    ''' Same swap for timers.json; an empty list writes nothing and returns True, leaving the
    ''' previous file.
    ''' </summary>
    Private Function WriteTimersToFile(timers As List(Of clsTIMER)) As Boolean
        If timers Is Nothing Or timers.Count = 0 Then Return True
        Try
            If gInShutDown Then
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "BravoBex", "Saving " & timers.Count.ToString & " timers...")
            End If
            Dim output As String = Me.SerializeToJsonObject(timers)
            If Not output = "" Then
                Dim timerFile As String = GetTimerFile() & ".temp"
                File.WriteAllText(timerFile, output)
                Dim testTimers = ReadTimersFromFile(False, timerFile)
                If timers.Count = testTimers.Count Then
                    ' file contains correct number of records, move it.
                    Dim timerFileBak As String = GetTimerFile() & ".bak"
                    Try
                        File.Delete(timerFileBak)
                    Catch ex As Exception
                    End Try
                    Try
                        File.Move(GetTimerFile(), timerFileBak)
                    Catch ex As Exception
                    End Try
                    File.Move(timerFile, GetTimerFile())
                End If
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing counters.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads timers.json, or its .bak, in one deserialize; a missing or unreadable file gives
    ''' Nothing.
    ''' </summary>
    Private Function ReadTimersFromFile(ByVal UseBackup As Boolean, ByVal timer_file As String) As List(Of clsTIMER)
        Dim loadFile As String
        If UseBackup Then
            loadFile = timer_file & ".bak"
        Else
            loadFile = timer_file
        End If
        If Not File.Exists(loadFile) Then
            Return Nothing
        End If
        ' loadFile should exist at this point.
        Try
            Dim timersLoadString As String
            Dim timerList As List(Of clsTIMER)
            timersLoadString = File.ReadAllText(loadFile)
            timerList = Me.DeserializeFromJsonString(Of List(Of clsTIMER))(timersLoadString)
            Return timerList
        Catch ex As Exception
            WriteMon("Error", $"Error while reading timers.json : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try

    End Function

#End Region

#Region "Z-Wave Scenes File"
    Private Function GetZWSceneFile(Optional ByVal folderName As String = Nothing) As String
        If folderName Is Nothing Then folderName = DbFolderPath
        Return FixPath($"{folderName}\{ZWSceneFileName}")
    End Function

    ''' <summary>
    ''' Writes the Z-Wave scenes (Global_Lists.ZWaveScenesSL), none as an empty list, so that a
    ''' deleted scene stays deleted.
    ''' </summary>
    Private Function WriteZWScenesToFile() As Boolean
        ' Builds the JsonZWScene copies under the list's SyncRoot, skipping any entry that isn't a
        ' clsZWScene.
        Dim scenes As New List(Of JsonZWScene)
        SyncLock ZWaveScenesSL.SyncRoot
            For i As Integer = 0 To ZWaveScenesSL.Count - 1
                Dim scene As clsZWScene = TryCast(ZWaveScenesSL.GetByIndex(i), clsZWScene)
                If scene IsNot Nothing Then scenes.Add(New JsonZWScene(scene))
            Next
        End SyncLock
        Try
            Dim output As String = Me.SerializeToJsonObject(scenes)
            If Not output = "" Then
                Dim sceneFile As String = GetZWSceneFile() & ".temp"
                File.WriteAllText(sceneFile, output)
                Dim testScenes = ReadZWScenesFromFile(False, sceneFile)
                ' The read-back is checked for Nothing before the counts are compared, so an
                ' unreadable .temp keeps the current file and the result is still True.
                If testScenes IsNot Nothing AndAlso scenes.Count = testScenes.Count Then
                    ' file contains correct number of records, move it.
                    Dim sceneFileBak As String = GetZWSceneFile() & ".bak"
                    Try
                        File.Delete(sceneFileBak)
                    Catch ex As Exception
                    End Try
                    Try
                        File.Move(GetZWSceneFile(), sceneFileBak)
                    Catch ex As Exception
                    End Try
                    File.Move(sceneFile, GetZWSceneFile())
                End If
            End If
            Return True
        Catch ex As Exception
            WriteMon("Error", $"Error while writing zwscenes.json : {ex.Message}", "", 0, "BravoBex", 0, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads zwscenes.json, or its .bak, and converts each JsonZWScene back to a clsZWScene,
    ''' skipping null entries. It returns Nothing for a missing file, a file that parses to Nothing,
    ''' or any error.
    ''' </summary>
    Private Function ReadZWScenesFromFile(ByVal UseBackup As Boolean, ByVal scenes_file As String) As List(Of clsZWScene)
        Dim loadFile As String = If(UseBackup, scenes_file & ".bak", scenes_file)
        If Not File.Exists(loadFile) Then Return Nothing
        Try
            Dim sceneList = Me.DeserializeFromJsonString(Of List(Of JsonZWScene))(File.ReadAllText(loadFile))
            If sceneList Is Nothing Then Return Nothing
            Dim scenes As New List(Of clsZWScene)
            For Each item In sceneList
                If item IsNot Nothing Then scenes.Add(item.GetScene)
            Next
            Return scenes
        Catch ex As Exception
            WriteMon("Error", $"Error while reading zwscenes.json : {ex.Message}", "", 0, "BravoBex", 0, True)
            Return Nothing
        End Try
    End Function

#End Region

#Region "Serialize & Deserialize & ReadJson & WriteJson"
    ''' <summary>
    ''' Has two modes. Without a filename it returns the JSON text, or "" when the object is Nothing
    ''' or serializing fails, which callers take as the sign not to write. With a filename it writes
    ''' filename.new, turns the old filename into filename.bak and the .new into filename, and
    ''' returns "". TypeNameHandling.Auto writes $type names where the runtime type differs from the
    ''' declared one; the binder plays a part only when reading.
    ''' </summary>
    Private Function SerializeToJsonObject(Of TObjectType)(ByVal serializableObject As TObjectType, Optional ByVal filename As String = "") As String
        If serializableObject Is Nothing Then Return ""
        Try
            If filename <> "" Then
                Dim serializer = New JsonSerializer()
                serializer.TypeNameHandling = TypeNameHandling.Auto
                Using swNew As New StreamWriter($"{filename}.new")
                    Using writer As JsonWriter = New JsonTextWriter(swNew)
                        serializer.Serialize(writer, serializableObject)
                    End Using
                End Using

                Try
                    ' Delete and move failures are only logged or ignored; after a failed move the
                    ' earlier file stays in place.
                    File.Delete($"{filename}.bak")
                Catch ex As IOException
                    WriteMon("Error", $"Cannot delete {filename}.bak", "", 0, "HomeSeer", 0, True)
                Catch ex As UnauthorizedAccessException
                    WriteMon("Error", $"Cannot delete {filename}.bak", "", 0, "HomeSeer", 0, True)
                End Try
                Try
                    File.Move($"{filename}", $"{filename}.bak")
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try

                Try
                    File.Move($"{filename}.new", $"{filename}")
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
                Return ""
            Else
                Dim settings = New JsonSerializerSettings()
                settings.TypeNameHandling = TypeNameHandling.Auto
                Return JsonConvert.SerializeObject(serializableObject, settings)
            End If
        Catch ex As Exception
            WriteMon("Error", $"Error while serializing object for database : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Deserializes with TypeNameHandling.Auto and the StoredTypes binder, so a $type in the text
    ''' can only create a type the binder accepts. Nothing text, or any error (logged), returns
    ''' Nothing, the default of TObjectType.
    ''' </summary>
    Private Function DeserializeFromJsonString(Of TObjectType)(ByVal jsonString As String) As TObjectType
        If jsonString Is Nothing Then Return Nothing
        Try
            Dim settings = New JsonSerializerSettings()
            settings.TypeNameHandling = TypeNameHandling.Auto
            settings.SerializationBinder = StoredTypes

            Return JsonConvert.DeserializeObject(Of TObjectType)(jsonString, settings)
        Catch ex As Exception
            WriteMon("Error", $"Error while deserializing object from database : {ex.Message}", "", 0, "HomeSeer", 0, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The types the type names in a JSON file may make: the program's own (triggers, actions and the
    ''' rest of what it stores), the public generic collections of them, arrays of them, and the plain
    ''' values. Any other named type stops the read.
    ''' </summary>
    Private Class StoredTypesBinder
        Inherits Newtonsoft.Json.Serialization.DefaultSerializationBinder

        ''' <summary>
        ''' Resolves the name as the default binder does, then refuses any type that fails
        ''' IsStoredType by throwing JsonSerializationException. That stops the deserialize:
        ''' whole-file readers log it and return Nothing, and ReadEventsFromFile skips that one
        ''' event.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            Dim t As Type = MyBase.BindToType(assemblyName, typeName)
            If Not IsStoredType(t) Then Throw New JsonSerializationException($"Type {typeName}, {assemblyName} is not one the program stores")
            Return t
        End Function

        ''' <summary>
        ''' Example: EvAct_BASE() is judged by its element type. List(Of EventClass) passes as a
        ''' public System.Collections.Generic type whose only argument comes from this assembly, and
        ''' Dictionary(Of String, Integer) passes because both arguments pass. A type from another
        ''' assembly that is neither primitive nor String fails.
        ''' </summary>
        Private Shared Function IsStoredType(ByVal t As Type) As Boolean
            If t.IsArray Then Return IsStoredType(t.GetElementType)
            If t.IsGenericType AndAlso t.IsPublic AndAlso t.Namespace = "System.Collections.Generic" Then Return t.GetGenericArguments.All(AddressOf IsStoredType)
            Return t.Assembly Is GetType(JsonDatabase).Assembly OrElse t.IsPrimitive OrElse t Is GetType(String)
        End Function
    End Class

    ''' <summary>
    ''' One shared instance is used by every read in this class.
    ''' </summary>
    Private Shared ReadOnly StoredTypes As New StoredTypesBinder
#End Region

End Class
