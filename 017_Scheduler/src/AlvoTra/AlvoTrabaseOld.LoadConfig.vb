' Loads a scheduler configuration from an SQLite file with an .hsd extension into the in-memory
' device and event stores. LoadConfig cleans up the path and passes it to LoadConfig_HSD. That
' method restores a corrupt file from its ".last" backup, points the shared database file name at
' the file through SetDB and checks the stored version. It then loads devices, event groups,
' events, counters and timers in that order. Connections come from GetConnectionADODB, which uses
' the shared file name unless given a path, retries failed opens and creates missing files.
' DBLoaded is cleared at the start and set only after every stage succeeds.
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports Scheduler.Classes

Namespace AlvoTra
Partial Friend Class AlvoTrabaseOld

#Region "HomeSeer Ini File Default Names and Values"
#End Region

    ''' <summary>
    ''' Public entry point that returns True only when LoadConfig_HSD gets through every loading
    ''' stage.
    ''' </summary>
    Public Function LoadConfig(FileName As String) As Boolean
        'loads the system control files from disk

        FileName = FixPath(FileName).Trim
        ' The path is normalized with FixPath and trimmed before LoadConfig_HSD runs, so its
        ' extension and existence checks see the cleaned name.
        Return LoadConfig_HSD(FileName)

    End Function

    ''' <summary>
    ''' Returns False on the first stage that fails fatally and leaves DBLoaded False in that case.
    ''' Problems with a single device or event are logged and skipped instead. Stages run in a fixed
    ''' order: integrity and restore, SetDB, the version check, then devices, event groups, events,
    ''' counters and timers. The order matters because GetDBVersion and the later queries read the
    ''' file name that SetDB stores.
    ''' </summary>
    Private Function LoadConfig_HSD(filename As String) As Boolean
        ' Assigning Nothing to a Boolean gives False. GetDBVersion overwrites this value through
        ' its ByRef parameter anyway.
        Dim enumError As Boolean = Nothing
        Dim Device As Classes.DeviceClass = Nothing
        Dim colDevices As List(Of Classes.DeviceClass)
        Dim oEvent As Classes.EventClass = Nothing
        Dim colEvents As List(Of Classes.EventClass)

        Dim sFile As String = ""
        Dim bReturn As Boolean
        Dim LoadCount As Short
        Dim sSection As String = ""
        Dim bDetailDebug As Boolean = False
        Dim sCurrSection As String = ""
        Dim loopCount = 0

        sSection = "Load Config"

        ' This runs before the extension and existence checks below. GetConnectionADODB creates a
        ' missing file, so the integrity check only runs when the file already exists.
        If FileExists(filename) AndAlso Has_DB_Integrity(filename) = False Then
            'bad file, try to fix
            WriteMon("Error", "Configuration file is corrupt, attempting to restore from backup", "", 0, "HomeSeer", 0, True)

            ' The backup name inserts ".last" before the extension, so "house.hsd"
            ' becomes "house.last.hsd" and "house.HSD" becomes "house.last.HSD".
            Dim sFileBackup = Path.ChangeExtension(filename, ".last" & Path.GetExtension(filename))

            ' With no backup, the corrupt file is left in place and loading goes on against it.
            If File.Exists(sFileBackup) Then
                ' The copy to ".bad" keeps the damaged file for inspection. It does not overwrite,
                ' so if a ".bad" copy already exists the copy fails and is ignored.
                Try
                    'move the bad file
                    File.Copy(filename, filename & ".bad")
                Catch ex As Exception
                    'do nothing
                End Try
                ' The restore copy below overwrites. If this delete fails and the copy also
                ' fails, the error is logged and loading continues.
                Try
                    ' The file is deleted before the restore. If the restore then fails, the file
                    ' is missing and the existence check below returns False.
                    File.Delete(filename)
                Catch ex As Exception
                    'do nothing
                End Try

                'restore last known config
                Try
                    ' Overwrite is True, so the restore still works if the delete above failed.
                    File.Copy(sFileBackup, filename, True)
                Catch ex As Exception
                    WriteMon("Error", "Failed to restore configuration file from backup: " & ex.Message, "", 0, "HomeSeer", 0, True)
                End Try

            End If

        End If

        loopCount += 1

        'When loading ini or DB, we reset this so that the event queries will be performed on the new DB instead of the old DB
        DBLoaded = False

        ' The result stays False unless execution reaches the end of the method. All success exits
        ' go through that final Return True.
        bReturn = False

        Try
            ' Right(sFile.ToUpper, 4) compares the extension without regard to case. For example,
            ' "Home.Hsd" passes and "Home.db" is rejected.
            sFile = filename.Trim

            If Right(sFile.ToUpper, 4) <> ".HSD" Then
                'we were passed a filename with an invalid name
                WriteMon("Error", "LoadConfig was passed a filename that does not appear to have an HSD extension: " & filename, "", 0, "HomeSeer", 0, True)
                Return False
            Else
                'database detected
                If File.Exists(FixPath(sFile)) = False Then
                    ' The message mentions creation, but this branch returns without creating
                    ' anything. A missing file is only created when GetConnectionADODB is asked to
                    ' open it.
                    WriteMon("Warning", "Cannot load configuration, file is missing: " & FixPath(sFile) & " (File will be created)", "", 0, "HomeSeer", 0, True)
                    Return False
                Else
                    'accessing database, set our target
                    SetDB(FixPath(sFile))
                End If
            End If

        Catch ex As Exception
            ' SetDB is reached only when the extension and existence checks both pass. Any
            ' exception before that point ends the load.
            WriteMon("LoadConfigDB", "Exception error accessing configuration database: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        'check version.  If version is not in the DB, then do not try to run it.
        DBVersion_from_DB = GetDBVersion(enumError)
        ' GetDBVersion sets this flag when the Control table has no row with ID 1, when that row
        ' has no database_version column, or when the query throws.
        If enumError = True Then
            WriteMon("Error", "Failed to get version information from configuration database (invalid database), data NOT loaded.", "", 0, "HomeSeer", 0, True)
            Return False
        End If

        ' This catches a version read as zero or negative, including the -1 that GetDBVersion
        ' returns on failure.
        If DBVersion_from_DB < 1 Then
            WriteMon("Error", "Failed to get version information from configuration database, data NOT loaded.", "", 0, "HomeSeer", 0, True)
            Return False
        End If

        ' Together with the next check, this accepts only a version exactly equal to 20130227. A
        ' stored version of 20130226 is rejected here, and 20130228 is rejected below.
        If DBVersion_from_DB < 20130227 Then
            WriteMon("Error", "The configuration database is an older version, please update CYNOREL first, cannot load this database.", "", 0, "HomeSeer", 0, True)
            Return False
        End If

        If DBVersion_from_DB > 20130227 Then
            WriteMon("Error", "You cannot use a newer version of the HomeSeer database with this version of this software.", "", 0, "HomeSeer", 0, True)
            WriteMon("Error", "Your HomeSeer database is newer than what this version of HomeSeer expected.", "", 0, "HomeSeer", 0, True)
            WriteMon("Error", "Your HomeSeer database is version " & DBVersion_from_DB.ToString & " and this version of this program expected " & 20130227.ToString, "", 0, "HomeSeer", 0, True)
            Return False
        End If

        'STEP1:   load the devices from the database
        colDevices = GetDevices("")

        'We need to double check for empty lists on devices
        If colDevices Is Nothing Then
            ' GetDevices can return Nothing. Replacing it with an empty list lets the count check
            ' and the loop below run without a null check.
            colDevices = New List(Of Classes.DeviceClass)
        End If

        ' An empty device list only produces a warning. Loading still goes on to events.
        If colDevices.Count = 0 Then
            WriteMon("Warning", "Configuration database has no devices in it: " & sFile, "", 0, "HomeSeer", 0, True)
        End If

        'STEP2:   Load the devices into the HomeSeer Core
        DV_Request(DeviceList_Request.z_Clear_Device_List, "")
        ' The device list in the core was cleared just above, so devices from an earlier load do
        ' not mix with these.
        WriteMon("Database", "Loading Devices...", "", 0, "HomeSeer", 0, True)

        Try
            ' LoadCount counts every non-null entry, including devices rejected for a bad
            ' reference and devices whose add failed. For example, 10 entries with one HSRef of 0
            ' still report "10 total devices loaded."
            LoadCount = 0
            Dim BadDevices(255) As Boolean
            For i = 0 To 254
                BadDevices(i) = False
            Next

            For Each Device In colDevices

                If Device IsNot Nothing Then

                    LoadCount += 1

                    ' A reference below 1 is logged and the device is skipped. The loop then goes
                    ' on to the next device.
                    If Device.HSRef < 1 Then
                        WriteMon("Error", "Bad device found in database - reference is null. ", "", 0, "HomeSeer", 0, True)
                    Else
                        sCurrSection = "dv.name"
                        ' An empty or null name is replaced before the add, so the core never gets
                        ' a device without a name.
                        If StringIsNullOrEmpty(Device.HSName) Then Device.HSName = "no name in config"

                        'update the Core
                        If (DV_Request(DeviceList_Request.Add_Device, Device) = False) Then
                            'Add failed...likely duplicate entry
                            WriteMon("Error", "Device " & DeviceName(Device, False) & " encountered an error being loaded from the database.  Check the log for additional details if available.", "", 0, "HomeSeer", 0, True)
                        End If

                    End If

                End If

            Next

            ' Any exception inside the loop ends the whole load at the Catch below. sCurrSection
            ' tells the log which step was running.
            WriteMon(sSection, LoadCount.ToString & " total devices loaded.", "", 0, "HomeSeer", 0, True)

        Catch ex As Exception
            WriteMon(sSection, "Exception error loading devices (" & sCurrSection & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        'STEP3:   Load the Event Manager Events

        EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()

        ' Event groups are loaded before events. RemoveOrphanGroups runs after all events are
        ' added and can then drop groups that no event uses.
        WriteMon(sSection, "Loading Event Groups...", "", 0, "HomeSeer", 0, True)
        Try
            Dim oEvGroups = GetEventGroups()

            ' An empty or Nothing result skips DBSetGroups, so no group call is made at all.
            If oEvGroups IsNot Nothing AndAlso oEvGroups.Count > 0 Then
                EventManager.DBSetGroups(oEvGroups)
            End If
        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading EVENT GROUP data: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        WriteMon(sSection, "Loading Events...", "", 0, "HomeSeer", 0, True)

        Try
            ' A null or empty event list is accepted. The event count is then reported as 0 and
            ' loading goes on to counters.
            colEvents = GetEvents()

            ' LoadCount is reused from the device step, so it must be reset here before counting
            ' events.
            LoadCount = 0

            If colEvents Is Nothing OrElse colEvents.Count < 1 Then
                'this means that no events are saved, even for previous versions, this is odd, but can happen
            Else

                Dim evName As String = ""

                For Each oEvent In colEvents

                    ' The per-event Try makes a failure in one event log a message and skip only
                    ' that event. LoadCount was already raised for it before the failure.
                    Try
                        If oEvent Is Nothing Then Continue For
                        LoadCount += 1
                        Dim bGoodRef As Boolean = True
                        bDetailDebug = False
                        ' There are three cases. A reference below 1 gets a fresh one and keeps
                        ' bGoodRef True with bDetailDebug False. If CheckEvRefUnused returns
                        ' False, the event gets a fresh reference and bDetailDebug is set.
                        ' Otherwise the stored reference is kept and bGoodRef is set to False.
                        If oEvent.evRef < 1 Then
                            oEvent.evRef = EventManager.GenEvRef
                        Else
                            If CheckEvRefUnused(oEvent.evRef) = False Then
                                oEvent.evRef = EventManager.GenEvRef
                                bDetailDebug = True
                            Else
                                bGoodRef = False
                            End If
                        End If

                        sCurrSection = "ev.Recurring_Last"
                        ' evName is captured before the trigger work, so the Catch below can name
                        ' the event that failed.
                        evName = oEvent.Name

                        'START fix for old RI type in events
                        '- this code will auto change old recurring trigger data to new type
                        For Each evTRIG In oEvent.Triggers.GetAllOf(TRIGGER_TYPE.TYPE_RECURRING)

                            ' The migration moves a positive mvarRI into RecurringInterval and
                            ' then sets mvarRI to zero. Running it again on the same trigger does
                            ' nothing. For example, an mvarRI of 90 seconds becomes a
                            ' RecurringInterval of 90 seconds and an mvarRI of 0.
                            If evTRIG IsNot Nothing Then
                                Dim local_trigger = evTRIG
                                If local_trigger IsNot Nothing AndAlso local_trigger.TriggerType = TRIGGER_TYPE.TYPE_RECURRING Then
                                    Dim tr As Classes.EvTrig_RECURRING = Nothing
                                    Try
                                        ' A failed cast leaves tr as Nothing, so a trigger that
                                        ' reports the recurring type but is another class is
                                        ' skipped rather than ending the event's load.
                                        tr = CType(evTRIG, EvTrig_RECURRING)
                                    Catch ex As Exception
                                        tr = Nothing
                                    End Try

                                    If tr IsNot Nothing Then
                                        If tr.mvarRI.TotalSeconds > 0 Then
                                            tr.RecurringInterval = tr.mvarRI
                                            tr.mvarRI = New System.TimeSpan(0)
                                        End If
                                    End If
                                End If
                            End If
                        Next
                        'END fix for old RI type in events


                        'START fix for old RI type in event groups
                        '- this code will auto change old recurring trigger data to new type
                        If oEvent.EvGroup IsNot Nothing AndAlso oEvent.EvGroup.GlobalConditions IsNot Nothing Then
                            ' The same migration is applied to recurring triggers in the event's
                            ' group global conditions. Events that share a group reach the same
                            ' triggers, and the zeroed mvarRI stops the move from happening twice.
                            For Each evTRIG In oEvent.EvGroup.GlobalConditions.GetAllOf(TRIGGER_TYPE.TYPE_RECURRING)

                                If evTRIG IsNot Nothing Then
                                    Dim local_trigger = evTRIG
                                    If local_trigger IsNot Nothing AndAlso local_trigger.TriggerType = TRIGGER_TYPE.TYPE_RECURRING Then
                                        Dim tr As Classes.EvTrig_RECURRING = Nothing
                                        Try
                                            tr = CType(evTRIG, EvTrig_RECURRING)
                                        Catch ex As Exception
                                            tr = Nothing
                                        End Try

                                        If tr IsNot Nothing Then
                                            If tr.mvarRI.TotalSeconds > 0 Then
                                                tr.RecurringInterval = tr.mvarRI
                                                tr.mvarRI = New System.TimeSpan(0)
                                            End If
                                        End If
                                    End If
                                End If

                            Next
                        End If
                        'END fix for old RI type in event groups

                        For Each evTRIG In oEvent.Triggers.GetAll

                            ' This pass runs after the migration and covers every trigger of the
                            ' event, not only the ones GetAllOf returned.
                            If evTRIG IsNot Nothing Then
                                Dim local_trigger = evTRIG
                                If local_trigger IsNot Nothing AndAlso local_trigger.TriggerType = TRIGGER_TYPE.TYPE_RECURRING Then
                                    Dim tr As Classes.EvTrig_RECURRING = Nothing
                                    Try
                                        tr = CType(evTRIG, EvTrig_RECURRING)
                                    Catch ex As Exception
                                        tr = Nothing
                                    End Try

                                    If tr IsNot Nothing Then
                                        ' A Date compared with Nothing tests for the default
                                        ' DateTime value. A recurring trigger with no stored last
                                        ' run gets the current time as its starting point.
                                        If tr.Recurring_Last = Nothing Then
                                            tr.Recurring_Last = Now
                                        End If
                                    End If
                                End If

                            End If

                        Next

                        ' Only the first case above reaches this message: an event whose stored
                        ' reference was below 1 and has just been given a new one.
                        If bGoodRef = True And bDetailDebug = False Then
                            WriteMon(sSection, "Error: An event was found with an invalid event reference.  --- Event: " & EventName(oEvent), "", 0, "HomeSeer", 0, True)
                        End If

                        ' The event is added with whatever reference it ended up with after the
                        ' checks above.
                        EventManager.AddEvent(oEvent)

                    Catch ex As Exception
                        WriteMon(sSection, "Exception error loading event named " & evName & ": " & ex.Message, "", 0, "HomeSeer", 0, True)
                    End Try

                Next

                Try
                    ' This runs only when at least one event was processed. A failure here ends
                    ' the whole load, not just this step.
                    EventManager.RemoveOrphanGroups()
                Catch ex As Exception
                    WriteMon("LoadConfigDB", "Exception error loading secondary EVENT GROUP data: " & ex.Message, "", 0, "HomeSeer", 0, True)
                    Return False
                End Try

            End If

            WriteMon(sSection, LoadCount.ToString & " total events loaded.", "", 0, "HomeSeer", 0, True)
        Catch ex As Exception
            WriteMon(sSection, "Exception error loading events (" & sCurrSection & "): " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        ' Counters and timers follow the same pattern as event groups. A null or empty array skips
        ' the EventManager call, and any exception ends the load.
        WriteMon(sSection, "Loading COUNTERS...", "", 0, "HomeSeer", 0, True)

        'Counters
        Try
            Dim colCounters As clsCOUNTER() = GetAllCounters()
            If colCounters IsNot Nothing AndAlso colCounters.Count > 0 Then
                EventManager.DBSetCounters(colCounters)
            End If

        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading COUNTER data: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        'TIMERS
        WriteMon(sSection, "Loading TIMERS...", "", 0, "HomeSeer", 0, True)

        Try
            Dim colTimers As clsTIMER() = GetAllTimers()
            If colTimers IsNot Nothing AndAlso colTimers.Count > 0 Then
                EventManager.DBSetTimers(colTimers)
            End If

        Catch ex As Exception
            WriteMon("LoadConfigDB", "Exception error loading TIMER data: " & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

        ' DBLoaded was cleared at the start, so it becomes True only when this line is reached
        ' after every stage.
        DBLoaded = True
        Return True

    End Function

    Friend Function Has_DB_Integrity(sFile As String) As Boolean

        Dim sMessage As String = ""
        Dim bIntegrityTest As Boolean = True
        Dim bIsOK As Boolean = True

        Dim sqlite_conn As SQLiteConnection = Nothing
        Dim sqlite_cmd As SQLiteCommand = Nothing
        Dim sqlite_datareader As SQLiteDataReader = Nothing

        ' This is called only when the file already exists. For a missing file, GetConnectionADODB
        ' would create an empty database.
        sqlite_conn = GetConnectionADODB(DBOpenMode.Read, sFile)

        If sqlite_conn Is Nothing Then
            Return False
        End If

        Try
            sqlite_cmd = sqlite_conn.CreateCommand
            sqlite_cmd.CommandText = "PRAGMA integrity_check"
            sqlite_datareader = sqlite_cmd.ExecuteReader()
            If sqlite_datareader.HasRows Then
                'we should have one row returned that says OK
                While sqlite_datareader.Read()
                    sMessage = sqlite_datareader.GetString(0)
                    ' bIntegrityTest is always True, so this passes only when the first row is
                    ' exactly "ok", which SQLite returns as the single row for a healthy file.
                    If bIntegrityTest = String.Equals(sMessage, "ok", StringComparison.OrdinalIgnoreCase) Then
                        'integrity passed
                        bIsOK = True
                    Else
                        'integrity failed
                        bIsOK = False
                    End If
                    ' When integrity_check finds problems it returns one row per problem. Reading
                    ' just the first row is enough, because any first row other than "ok" marks a
                    ' failure.
                    Exit While
                End While
                'shut down datareader
                sqlite_datareader.Close()
            Else
                'An error
                bIsOK = False
            End If
        Catch ex As Exception
            ' An exception counts as a failed integrity check, so an unreadable file is sent to
            ' the backup restore.
            bIsOK = False
        Finally
            ' The connection is closed and disposed on every path, including after an exception in
            ' the query.
            sqlite_cmd.Dispose()
            sqlite_conn.Close()
            sqlite_conn.Dispose()
        End Try

        Return bIsOK

    End Function

    ''' <summary>
    ''' Reads database_version from the Control row whose ID is 1, in the file named by mDBFileName.
    ''' SetDB must be called first. InvalidDatabase starts as True and is cleared only when the
    ''' column is found. When the column is missing the method returns -1. When several columns
    ''' match the name, the first one wins because of Exit For.
    ''' </summary>
    Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer
        'Get the control version.
        'if version is -1, then database is invalid

        Dim iTemp As Integer = -1

        InvalidDatabase = True

        Dim sqlite_conn As SQLiteConnection = Nothing
        Dim sqlite_cmd As SQLiteCommand = Nothing
        Dim sqlite_datareader As SQLiteDataReader = Nothing

        ' An empty file name makes GetConnectionADODB use mDBFileName, which LoadConfig_HSD sets
        ' through SetDB just before this call.
        sqlite_conn = GetConnectionADODB(DBOpenMode.Read, "")

        If sqlite_conn Is Nothing Then
            Return -1
        End If

        Try
            sqlite_cmd = sqlite_conn.CreateCommand
            sqlite_cmd.CommandText = "select * from Control WHERE ID = 1"
            sqlite_datareader = sqlite_cmd.ExecuteReader()
            If sqlite_datareader.HasRows Then
                While sqlite_datareader.Read()
                    For i As Integer = 0 To sqlite_datareader.FieldCount - 1
                        ' Column names are compared in lowercase, so "Database_Version" or
                        ' "DATABASE_VERSION" are also found.
                        If sqlite_datareader.GetName(i).ToLower = "database_version" Then
                            ReadDB(iTemp, sqlite_datareader, i)
                            InvalidDatabase = False
                            Exit For
                        End If
                    Next
                End While
                'shut down datareader
                sqlite_datareader.Close()
                ' If the row exists but has no version column, iTemp is still -1, so -1 is
                ' returned with InvalidDatabase still True.
                Return iTemp
            End If

            sqlite_datareader.Close()

            ' There was no row with ID 1. InvalidDatabase stays True from its initial value.
            Return -1

        Catch ex As Exception

            fDEBUG_DATABASE("Exception in GetDBVersion: " & ex.Message)
            InvalidDatabase = True
            Return -1

        Finally
            sqlite_cmd.Dispose()
            sqlite_conn.Close()
            sqlite_conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns an open connection or Nothing. Mode only sets the read-only flag when the file
    ''' already exists. A missing file is created, together with its folder, and opened read/write.
    ''' For an existing file that will not open, there are 4 retries 5 seconds apart. Then one
    ''' attempt is made to delete a leftover "-journal" file, followed by one more open. A file that
    ''' never opens is tried 6 times before Nothing is returned.
    ''' </summary>
    Private Function GetConnectionADODB(Mode As DBOpenMode, Optional sDBFilename As String = "") As SQLiteConnection
        'connects to the database

        Dim sFilePath As String = ""
        Dim bReadOnly As Boolean = If(Mode = DBOpenMode.Read, True, False)
        Dim tries As Integer
        Dim tried_delete_journal As Boolean
        Dim testConn As SQLiteConnection = Nothing

        ' An empty argument selects the shared file name set by SetDB, so callers without a path
        ' always reach the current database.
        If sDBFilename <> "" Then
            sFilePath = FixPath(sDBFilename)
        Else
            'we are always connecting to the one database
            sFilePath = FixPath(mDBFileName)
        End If

        If (gDebug And 256) = 256 Then
            WriteDebugLog("GetADOConnection: " & sFilePath, 256, False, False, False, False, False)
        End If

        Do
            Try

                testConn = New SQLiteConnection

                If FileExists(sFilePath) = True Then

                    ' And binds tighter than Or, so the name is logged when it has not been logged
                    ' yet, or when the previous name is set and differs from the current one.
                    If bWroteDBName = False Or gDBFileNamePrev <> mDBFileName And gDBFileNamePrev <> "" Then
                        'we just started up, write the name to the log. Or, if the name has changed, also log it
                        WriteMon("Database", "Opening (Mode=" & IIf(bReadOnly, "Read Only", "Read/Write") & ") up HomeSeer database " & sFilePath, "", 0, "HomeSeer", 0, True)
                        bWroteDBName = True
                    End If

                    'open file
                    Try
                        testConn.ConnectionString = GetConnectString(sFilePath, bReadOnly)
                        testConn.Open()
                    Catch ex As Exception
                        'file failed to open
                        testConn.Dispose()

                        ' Continue Do goes back to the top of the loop, where a new connection
                        ' object replaces the one disposed above.
                        If tries < 4 Then
                            WriteMon("Warning", "Database failed to open, waiting then retrying..." & ex.Message, "", 0, "HomeSeer", 0, True)
                            Thread.Sleep(5000)
                            tries += 1
                            Continue Do
                        Else
                            'hmmm...maybe a left over journal file?  We have not been able to delete it yet - this can happen on a crash it seems.  Lets try deleting it.  If that fails then we are really stuck.
                            If Not tried_delete_journal Then
                                Try
                                    ' SQLite keeps a rollback journal beside the database under
                                    ' the same name with "-journal" added. The flag below is set
                                    ' whether or not the delete works, so this is tried only once.
                                    File.Delete(sFilePath & "-journal")
                                Catch ex2 As Exception
                                    'we really cant get to it because of some lock.  file is probably in use and open by someone else.
                                End Try
                                tried_delete_journal = True
                                Continue Do
                            Else
                                WriteMon("Error", "Database failed to open.  File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True)
                                ' By this point tries has reached 4 and the journal step has been
                                ' done, so this is the final failure.
                                Return Nothing
                            End If
                        End If
                    End Try

                    Return testConn
                Else
                    'file does not exist - we should try to create it anyway
                    Try
                        ' The read-only flag is ignored here because creating the file needs write
                        ' access.
                        testConn.ConnectionString = GetConnectString(sFilePath, False)
                        Dim sDirectory = Path.GetDirectoryName(sFilePath)
                        If Not Directory.Exists(sDirectory) Then
                            Directory.CreateDirectory(sDirectory)
                        End If
                        ' CreateFile writes an empty database file, so a caller that asked for
                        ' read mode on a missing path gets a new, empty, writable database.
                        SQLiteConnection.CreateFile(sFilePath)
                        testConn.Open()
                        Return testConn
                    Catch ex As Exception
                        'can't create
                        WriteMon("Error", "Database failed to be created or opened. File: " & mDBFileName & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True)
                        Return Nothing
                    End Try

                End If
            Catch ex As Exception
                ' Errors outside the inner blocks, such as creating the connection object, end the
                ' loop with no retry.
                WriteMon("Error", "GetConnection error " & ex.Message, "", 0, "HomeSeer", 0, True)
                Return Nothing
            End Try
        Loop

    End Function

    ''' <summary>
    ''' Builds the connection string for the SQLite library. It asks for UTF-16 text encoding, full
    ''' synchronous writes and the read-only flag. For an empty or null path it logs an error and
    ''' returns an empty string.
    ''' </summary>
    Private Function GetConnectString(DBFile As String, bReadOnly As Boolean) As String

        If String.IsNullOrEmpty(DBFile) Then
            WriteMon("Error", "DB Connection string cannot be generated with a null file name.", "", 0, "HomeSeer", 0, True)
            fDEBUG_DATABASE("DB Connection string was called with a null database file name.")
            Return ""
        End If

        If bReadOnly Then
            'with read only enabled, some databases can be opened that cannot be written - this allows limited recovery mode
            Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=True"
        Else
            Return "data source=" & DBFile & ";useutf16encoding=True;synchronous=Full;read only=False"
        End If

    End Function

    ''' <summary>
    ''' Returns the shared file name exactly as SetDB stored it, after FixPath.
    ''' </summary>
    Public Function GetDB() As String
        Dim sReturn As String = mDBFileName

        Return sReturn

    End Function

    ''' <summary>
    ''' Sets the file that GetDBVersion and every other connection opened without an explicit path
    ''' will use.
    ''' </summary>
    Public Sub SetDB(ByVal sDatapath As String)

        If (gDebug And 256) = 256 Then
            WriteDebugLog("SetDB(" & sDatapath & ")", 256, False, False, False, False, False)
        End If

        ' The path is normalized here, so later callers of GetDB and GetConnectionADODB all see
        ' the same form.
        mDBFileName = FixPath(sDatapath)

    End Sub

    ''' <summary>
    ''' Normalizes the path with FixPath before checking it, so callers can pass the raw name and
    ''' get the same answer as for the fixed one.
    ''' </summary>
    Private Function FileExists(fpath As String) As Boolean

        If File.Exists(FixPath(fpath)) = True Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
End Namespace
