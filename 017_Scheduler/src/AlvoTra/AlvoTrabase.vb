' Loads a scheduler configuration from a database file with an .HSD extension into the in-memory
' device list, event manager, counters, timers and categories. It also runs a background thread
' that works through a queue of pending database saves. LoadConfig pauses the automation engine
' and hands the work to LoadConfig_HSD. That method works in a fixed order: open and version-check
' the file, load devices, reload event groups and then events, then counters, timers and
' categories, and finally either reload an older database or copy the file to a backup. DataBaseQ,
' reached through the global HSDB instance, is the queue shared by SaveItemThreadInit,
' StopSaveItemThread and SaveIndividualItemCount.
Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.Dynamic
Imports System.Reflection
Imports Scheduler.Classes

Namespace AlvoTra
Partial Friend Class AlvoTrabase

    ''' <summary>
    ''' Queue of pending save items. StopSaveItemThread waits for its Count to reach zero, and
    ''' SaveIndividualItemCount reports its Count.
    ''' </summary>
    Friend DataBaseQ As List(Of Global_Vars2.SaveDBItem)
    Private bWroteDBName As Boolean
    Private gDBFileNamePrev As String
    Private mDBFileName As String
    Private ObjectVer As Double
    ''' <summary>
    ''' Device references that LoadConfig_HSD reads back from HSDB after GetDevices. Each one is
    ''' deleted through DoDBConfigItem, then the list is cleared.
    ''' </summary>
    Friend BadDevices As List(Of Integer)
    Private colDeviceReSave As List(Of Scheduler.Classes.DeviceClass)
    Private colEventReSave As List(Of Scheduler.Classes.EventClass)
    ''' <summary>
    ''' Its entry values are converted to Integer and passed to DeleteEvent once events are loaded,
    ''' and then the list is cleared.
    ''' </summary>
    Public BadEventsList As SortedList

#Region "Load Config from Database"


    ''' <summary>
    ''' Trims and normalises the path, then holds gAutomationEnginePaused at True while
    ''' LoadConfig_HSD runs. The Finally block clears the flag even when loading throws. The return
    ''' value is LoadConfig_HSD's result unchanged.
    ''' </summary>
    Friend Function LoadConfig(ByVal FileName As String) As Boolean
        Dim bRet As Boolean = False
        Dim bFex As Boolean = False
        FileName = FixPath(FileName).Trim
        gAutomationEnginePaused = True
        Try
            bRet = LoadConfig_HSD(FileName)
        Finally
            gAutomationEnginePaused = False
        End Try
        Return bRet
    End Function
    ''' <summary>
    ''' Returns False from any stage that jumps to exitsub. Otherwise it returns bResult, which
    ''' holds the value of the latest DBSetGroups, DBSetCounters or DBSetTimers call, or False when
    ''' a reload reported an error.
    ''' </summary>
    Private Function LoadConfig_HSD(ByVal filename As String) As Boolean
        Dim ObjHS As Scheduler.Classes.DeviceClass = Nothing
        Dim colDevices As List(Of Scheduler.Classes.DeviceClass)
        Dim objHE As Scheduler.Classes.EventClass = Nothing
        Dim colEvents As List(Of Scheduler.Classes.EventClass)
        Dim sFname As String = ""
        Dim bErr As Boolean = False
        Dim bRet As Boolean = False
        Dim something_changed As Boolean = False
        Dim bResult As Boolean = True
        Dim sProc As String = ""
        Dim bEvRefInvalid As Boolean
        Dim icount As Short
        Dim sSub As String = ""
        Dim sExtra As String = ""
        Dim iSub As Integer = 0
        sProc = "Load Config"
        iSub += 1
        ' Cleared first, so any early exit leaves DBLoaded False; it is set True only at the end
        ' of a complete pass.
        DBLoaded = False
        bRet = False
        ' Every later read goes through HSDB, so it must exist before the file is opened.
        If (HSDB Is Nothing) Then
            HSDB = New AlvoTrabase
        End If
        Dim sData As String = ""
        Dim eg() As Scheduler.Classes.EventGroup

        Try
            sFname = filename.Trim
            ' The extension check is case-insensitive: for example "main.hsd" upper-cases to
            ' "MAIN.HSD", whose last four characters are ".HSD". A missing file only logs a
            ' warning and returns False.
            If Right(sFname.ToUpper, 4) = ".HSD" Then
                If IO.File.Exists(FixPath(sFname)) = False Then
                    WriteMon("Warning", "Cannot load configuration, file is missing: " & FixPath(sFname) & " (File will be created)")
                    bRet = False
                    GoTo exitsub
                End If
                HSDB.SetDB(FixPath(sFname))
                gConfigFilename = FixPath(sFname)
                ' Only the file name part is saved to the settings, while gConfigFilename keeps
                ' the full normalised path.
                SaveConfigSetting("HomeSeer", "Settings", "gConfigFilename", IO.Path.GetFileName(gConfigFilename), False)
                Try
                    ' A failure in this change notification is ignored, so it cannot stop the
                    ' load.
                    gPISC_Ref.RE_ConfigFileChanged()
                Catch ex As Exception
                End Try
            Else
                WriteMon("Error", "LoadConfig was passed a filename that does not appear to have an HSD extension: " & filename)
                bRet = False
                GoTo exitsub
            End If
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error accessing configuration database: " & ex.Message)
            bRet = False
            GoTo exitsub
        End Try

        ' A read error or a version below 1 aborts before the device list is cleared, so the
        ' current in-memory configuration is left as it was.
        DBVersion_from_DB = HSDB.GetDBVersion(bErr)

        If bErr = True Then
            WriteMon("Error", "Failed to get version information from configuration database (invalid database), data NOT loaded.")
            bRet = False
            GoTo exitsub
        End If
        If DBVersion_from_DB < 1 Then
            WriteMon("Error", "Failed to get version information from configuration database, data NOT loaded.")
            bRet = False
            GoTo exitsub
        End If

        ' There are three outcomes. A version below the supported number still loads but sets
        ' bDoReload, so Reload_Database runs at the end. A higher version aborts. An equal version
        ' loads normally and is backed up at the end.
        Dim bDoReload As Boolean = False
        If DBVersion_from_DB < 20130227 Then
            bDoReload = True
            WriteMon("Warning", "The configuration database is an older version.")
            WriteMon("Warning", "The current database will be copied to a backup name and a new database will be created under the current database name.")
        End If

        If DBVersion_from_DB > 20130227 Then 'check to see if db is newer than what this version of cynorel expects
            WriteMon("Error", "You cannot use a newer version of the HomeSeer database with this version of this software.")
            WriteMon("Error", "Your HomeSeer database is newer than what this version of HomeSeer expected.")
            WriteMon("Error", "Your HomeSeer database is version " & DBVersion_from_DB.ToString & " and this version of this program expected " & CInt(20130227).ToString)
            bRet = False
            GoTo exitsub
        End If

        colDevices = HSDB.GetDevices
        ' Each bad device is deleted from the database, and errors are swallowed. The list is then
        ' cleared so a later load does not process the same references again.
        If Not HSDB.BadDevices Is Nothing Then
            If HSDB.BadDevices.Count > 0 Then
                Try
                    Dim dev As Integer
                    For Each dev In HSDB.BadDevices
                        DoDBConfigItem(DBDoWhat.DeleteDevice, Nothing, dev)
                    Next
                Catch ex As Exception

                End Try
                Try
                    HSDB.BadDevices.Clear()
                Catch ex As Exception

                End Try
            End If
        End If
        Try
            ' Called once after devices load and again after events load, and exceptions are
            ' ignored both times.
            HSDB.Check_Device_ReSaves()
        Catch ex As Exception

        End Try

        If colDevices Is Nothing Then colDevices = New List(Of Scheduler.Classes.DeviceClass)
        If colDevices.Count = 0 Then
            WriteMon("Warning", "Configuration database has no devices in it: " & sFname)
        End If

        ' The existing device list is emptied before adding, so a load replaces devices rather
        ' than merging them.
        DV_Request(DeviceList_Request.z_Clear_Device_List, "")

        WriteMon("Database", "Loading Devices...")
        Try
            icount = 0
            Dim DevErrorList(255) As Boolean
            For x = 0 To 254
                DevErrorList(x) = False
            Next

            ' Nothing entries are skipped without being counted. Entries with HSRef below 1 are
            ' counted but not added, so with three entries, one of them at HSRef 0, the message
            ' says 3 loaded while only 2 were added.
            For Each ObjHS In colDevices
                If ObjHS Is Nothing Then Continue For
                icount += 1

                If ObjHS.HSRef < 1 Then
                    WriteMon("Error", "Bad device found in database - reference is null. ")
                Else
                    sSub = "dv.name"
                    ' A blank name is replaced so the device always has a name when it is added.
                    If StringIsNullOrEmpty(ObjHS.HSName) Then ObjHS.HSName = "no name in config"
                    If DV_Request(DeviceList_Request.Add_Device, ObjHS) = False Then
                        WriteMon("Error", "Device " & DeviceName(ObjHS) & " encountered an error being loaded from the database.  Check the log for additional details if available.")

                    End If
                End If


            Next
            WriteMon(sProc, icount.ToString & " total devices loaded.")

        Catch ex As Exception
            WriteMon(sProc, "Exception error loading devices (" & sSub & "): " & ex.Message)
            bRet = False
            GoTo exitsub
        End Try

        ' All events are removed before groups and events are read, so the event manager ends up
        ' holding only what this file contains.
        EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
        WriteMon(sProc, "Loading Event Groups...")
        Try
            eg = HSDB.GetEventGroups
            If Not eg Is Nothing Then
                If eg.Count > 0 Then
                    bResult = EventManager.DBSetGroups(eg)
                End If
            End If
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading EVENT GROUP data: " & ex.Message)
            bRet = False
            GoTo exitsub
        End Try

        WriteMon(sProc, "Loading Events...")
        Try
            colEvents = HSDB.GetEvents '' load all events

            Try
                HSDB.Check_Device_ReSaves()
            Catch ex As Exception

            End Try


            Dim x As Short
            Dim olde As EventGroup = Nothing
            Dim name As String = ""
            icount = 0
            If colEvents Is Nothing Then GoTo GotAllEvents
            If colEvents.Count < 1 Then GoTo GotAllEvents
            For Each ObjHE In colEvents
                Try
                    If ObjHE Is Nothing Then Continue For

                    icount += 1
                    ' Worked cases follow. If evRef is 0, a new reference is generated and
                    ' bEvRefInvalid stays True with something_changed False, so the error at the
                    ' end of the loop is logged. If evRef is already in use, a new reference is
                    ' generated and something_changed is True, so nothing is logged. An unused
                    ' positive reference is kept and nothing is logged.
                    bEvRefInvalid = True
                    something_changed = False
                    If ObjHE.evRef < 1 Then
                        ObjHE.evRef = EventManager.GenEvRef
                    Else
                        If CheckEvRefUnused(ObjHE.evRef) = False Then
                            ObjHE.evRef = EventManager.GenEvRef
                            something_changed = True
                        Else
                            bEvRefInvalid = False
                        End If
                    End If

                    sSub = "ev.Recurring_Last"
                    name = ObjHE.Name
                    ' A positive interval held in mvarRI is moved into RecurringInterval and
                    ' mvarRI is reset to zero. Intervals of zero or less are left alone. The same
                    ' step is repeated for the group's global conditions.
                    For Each tt In ObjHE.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_RECURRING)
                        If tt Is Nothing Then Continue For
                        If tt.TriggerType <> TRIGGER_TYPE.TYPE_RECURRING Then Continue For
                        Dim tr As EvTrig_RECURRING = Nothing
                        Try
                            tr = CType(tt, EvTrig_RECURRING)
                        Catch ex As Exception
                            tr = Nothing
                        End Try
                        If tr Is Nothing Then Continue For
                        If tr.mvarRI.TotalSeconds <= 0 Then Continue For
                        tr.RecurringInterval = tr.mvarRI
                        tr.mvarRI = New TimeSpan(0)
                    Next
                    If Not ObjHE.EvGroup Is Nothing Then
                        If Not ObjHE.EvGroup.GlobalConditions Is Nothing Then
                            For Each tt In ObjHE.EvGroup.GlobalConditions.GetAllOf(TRIGGER_TYPE.TYPE_RECURRING)
                                If tt Is Nothing Then Continue For
                                If tt.TriggerType <> TRIGGER_TYPE.TYPE_RECURRING Then Continue For
                                Dim tr As EvTrig_RECURRING = Nothing
                                Try
                                    tr = CType(tt, EvTrig_RECURRING)
                                Catch ex As Exception
                                    tr = Nothing
                                End Try
                                If tr Is Nothing Then Continue For
                                If tr.mvarRI.TotalSeconds <= 0 Then Continue For
                                tr.RecurringInterval = tr.mvarRI
                                tr.mvarRI = New TimeSpan(0)
                            Next
                        End If
                    End If


                    ' Comparing a Date with Nothing tests for its default value, so a recurring
                    ' trigger that has never run gets Now as its last run time.
                    For Each tg In ObjHE.Triggers.GetAll
                        If tg Is Nothing Then Continue For
                        If tg.TriggerType <> TRIGGER_TYPE.TYPE_RECURRING Then Continue For
                        Dim tr As EvTrig_RECURRING = Nothing
                        Try
                            tr = CType(tg, EvTrig_RECURRING)
                        Catch ex As Exception
                            tr = Nothing
                        End Try
                        If tr Is Nothing Then Continue For
                        If tr.Recurring_Last = Nothing Then
                            tr.Recurring_Last = Now
                        End If
                    Next

                    If bEvRefInvalid = True And something_changed = False Then
                        WriteMon(sProc, "Error: An event was found with an invalid event reference.  --- Event: " & EventName(ObjHE))
                    End If
                    ' An exception while handling one event is logged and the loop moves on to the
                    ' next event, so one bad event does not stop the rest from loading.
                    EventManager.AddEvent(ObjHE)
                Catch ex As Exception
                    WriteMon(sProc, "Exception error loading event named " & name & ": " & ex.Message)
                End Try

            Next
            Try
                ' Runs after every event has been added, and a failure here aborts the whole load.
                EventManager.RemoveOrphanGroups()
            Catch ex As Exception
                WriteMon("LoadConfigDB", "Exception error loading secondary EVENT GROUP data: " & ex.Message)
                bRet = False
                GoTo exitsub
            End Try
' Reached directly when there are no events, so bad events are still deleted in that case.
GotAllEvents:
            If BadEventsList IsNot Nothing Then
                If BadEventsList.Count > 0 Then
                    Try
                        Dim bde As DictionaryEntry
                        For Each bde In BadEventsList
                            Dim thing As Integer = CInt(bde.Value)
                            DeleteEvent(thing)
                        Next

                        BadEventsList.Clear()
                    Catch ex As Exception

                    End Try
                End If
            End If


            WriteMon(sProc, icount.ToString & " total events loaded.")
        Catch ex As Exception
            WriteMon(sProc, "Exception error loading events (" & sSub & "): " & ex.Message)
            bRet = False
            GoTo exitsub
        End Try


        '###############################################################
        WriteMon(sProc, "Loading COUNTERS...")
        Try
            ' Counters and timers are only replaced when the database returns a non-empty array.
            ' An exception in either step aborts the load.
            Dim vCounters() As Scheduler.Classes.clsCOUNTER = HSDB.GetAllCounters
            If Not vCounters Is Nothing Then
                If vCounters.Count > 0 Then
                    bResult = EventManager.DBSetCounters(vCounters)
                End If
            End If
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading COUNTER data: " & ex.Message)
            bRet = False
            GoTo exitsub
        End Try

        '############################################################
        WriteMon(sProc, "Loading TIMERS...")
        Try
            Dim vTimers() As Scheduler.Classes.clsTIMER = HSDB.GetAllTimers
            If Not vTimers Is Nothing Then
                If vTimers.Count > 0 Then
                    bResult = EventManager.DBSetTimers(vTimers)
                End If
            End If
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading TIMER data: " & ex.Message)
            bRet = False
            GoTo exitsub
        End Try

        ''load categories
        Try
            ' Category errors are swallowed. When no categories exist after reading, the defaults
            ' are installed.
            Dim allCats As ConcurrentDictionary(Of String, clsCategoryManager.category) = HSDB.GetAllCategories
            If Not allCats Is Nothing Then
                gCategories.AllCategories = allCats
            End If
            If gCategories.AllCategories.Count = 0 Then
                ''put default categories in.
                gCategories.DefaultCategories()
            End If
        Catch ex As Exception

        End Try

        ' Runs only when at least one device or event was loaded. An older database is reloaded,
        ' and any non-blank error string from the reload makes the result False.
        If DeviceListSL.Count + EventManager.Count > 0 Then
            If bDoReload = True Then
                ''do a reload first
                Dim reload_err As String = Reload_Database(True)
                If reload_err Is Nothing = False Then
                    If reload_err.Trim <> "" Then
                        bResult = False
                        WriteMon("Error", "Reloading DB: " & reload_err)
                    End If

                End If

            Else
                ''get backup filename
                Dim outfile As String = ""
                Dim errr As Boolean = False
                ' A blank backup name logs an error and skips the copy. Otherwise any existing
                ' backup file is deleted before copying. A failed copy is logged but does not
                ' change the returned result.
                outfile = GetBackupFileName(Global_Vars.gConfigFilename)
                If outfile = "" Then
                    WriteMon("ERROR", "Error establishing backup filename for current config file - please use SAVE AS now to save your configuration.")
                Else
                    If (IO.File.Exists(Global_Utils.FixPath(outfile))) Then
                        IO.File.Delete(Global_Utils.FixPath(outfile))
                    End If
                    Try
                        IO.File.Copy(Global_Utils.FixPath(Global_Vars.gConfigFilename), Global_Utils.FixPath(outfile))
                    Catch ex2 As Exception
                        WriteMon("ERROR", "Error copying current config file to backup file, please use SAVE AS now to save your configuration.")
                        WriteMon("ERROR", "Error is " & ex2.Message & " for file " & outfile)
                        errr = True
                    End Try
                End If
            End If

        End If

        ' Reached only after every stage completed or had its errors ignored.
        DBLoaded = True 'used to stop auto creation of devices if there is a serious error at least

        bRet = bResult

exitsub:
        LoadConfig_HSD = bRet
        Exit Function

    End Function
#End Region

    ''' <summary>
    ''' Initializes the Thread that is used for persisting data from a list queue.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SaveItemThreadInit()
        ' Makes sure HSDB and its queue exist, then starts a thread only when there is none or the
        ' previous one has ended. Repeated calls therefore never run two save threads at once. The
        ' thread name carries the start time.
        Dim bMakeNew As Boolean = False
        If HSDB Is Nothing Then HSDB = New AlvoTrabase
        If HSDB.DataBaseQ Is Nothing Then HSDB.DataBaseQ = New List(Of Global_Vars2.SaveDBItem)
        If SaveItemThread Is Nothing Then
            bMakeNew = True
        Else
            If SaveItemThread.IsAlive = False Then bMakeNew = True
        End If
        If bMakeNew = True Then
            SaveItemThread = New System.Threading.Thread(AddressOf SaveItemThreadProc)
            SaveItemThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Save Items"
            SaveItemThread.Start()
        End If
    End Sub
    ''' <summary>
    ''' Returns at once if no thread is alive or the queue is already empty. Otherwise it polls
    ''' every 100 ms, pumping DoEvents, until the queue empties or about 300 seconds pass, then
    ''' aborts the thread.
    ''' </summary>
    Public Sub StopSaveItemThread()
        Dim bAnnouncedPrevious As Boolean = False
        If Global_Vars2.SaveItemThread Is Nothing Then Exit Sub
        If Global_Vars2.SaveItemThread.IsAlive = False Then Exit Sub
        If Global_Vars2.HSDB Is Nothing Then Exit Sub
        If Global_Vars2.HSDB.DataBaseQ Is Nothing Then Exit Sub
        If Global_Vars2.HSDB.DataBaseQ.Count = 0 Then Exit Sub

        Dim swtmr As New Stopwatch
        swtmr.Start()
        Do
            Global_Utils.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            ' Int(seconds) Mod 20 = 0 stays true for the whole second from 20.0 to 20.9, which
            ' covers about ten polls. bAnnouncedPrevious keeps it to one message per mark, and
            ' resets once the second changes.
            If Int(swtmr.Elapsed.TotalSeconds) Mod 20 = 0 AndAlso swtmr.Elapsed.TotalSeconds >= 20 Then
                ' announce progress only once per 20-second mark
                If bAnnouncedPrevious = False Then
                    WriteMon("Shutdown", "Database 'Save Items' is still processing - " & Global_Vars2.HSDB.DataBaseQ.Count.ToString & " items to go.")
                    bAnnouncedPrevious = True
                End If
            Else
                bAnnouncedPrevious = False
            End If
        Loop Until Global_Vars2.HSDB.DataBaseQ.Count = 0 Or swtmr.Elapsed.TotalSeconds > 299
        swtmr.Stop()
        ' Anything still queued after the wait is dropped when the thread is aborted, so only a
        ' warning records it.
        If HSDB.DataBaseQ.Count > 0 Then
            WriteMon("Warning", "Database activity is incomplete after 5 minutes - terminating thread.")
        End If
        If SaveItemThread IsNot Nothing Then
            Try
                SaveItemThread.Abort()
            Catch ex As Exception

            End Try

        End If
    End Sub


    ''' <summary>
    ''' Returns 0 when HSDB or its queue is missing; otherwise it returns the number of items still
    ''' waiting to be saved.
    ''' </summary>
    Friend Function SaveIndividualItemCount() As Integer
        If Global_Vars2.HSDB Is Nothing Then Return 0
        If Global_Vars2.HSDB.DataBaseQ Is Nothing Then Return 0
        If Global_Vars2.HSDB.DataBaseQ.Count < 1 Then Return 0
        Return Global_Vars2.HSDB.DataBaseQ.Count
    End Function


End Class
End Namespace
