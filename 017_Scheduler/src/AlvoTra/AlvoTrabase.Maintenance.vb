' Saves single configuration items into the SQLite configuration database and maintains that
' database file: rebuilding, backing up, creating, compacting and version-checking it.
' DoDBConfigItemReal maps a DBDoWhat value to one HSDB save routine, wrapping the single item in a
' list or array. Reload_Database first copies the config file to a rotating backup name from
' GetBackupFileName, then deletes the file, recreates an empty database and can write the full
' configuration back. CreateDB builds the schema whose Control row GetDBVersion later reads. Every
' routine works on the shared gConfigFilename and reports problems through WriteMon rather than
' throwing.
Imports System.Data.SQLite
Imports Scheduler.Classes

Namespace AlvoTra
    Partial Class AlvoTrabase

        ''' <summary>
        ''' Saves one item of the kind named by DoWhat and returns False when a check or save fails.
        ''' Result starts as True, so a branch that leaves early via Exit Select (a null item or
        ''' empty name) still reports success. A DoWhat value with no matching Case also returns
        ''' True without saving anything.
        ''' </summary>
        Private Function DoDBConfigItemReal(ByVal DoWhat As DBDoWhat, ByVal SaveThis As Object) As Boolean
            Dim DEV As DeviceClass = Nothing
            Dim EV As EventClass = Nothing
            Dim EG As EventGroup = Nothing
            Dim CT As clsCOUNTER = Nothing
            Dim T As clsTIMER = Nothing
            Dim StartTime As DateTime
            Dim DBPath As String = ""
            Dim DBFilename As String = ""
            Dim Result As Boolean = True
            Dim EnergyObj As EnergyMod.Energy

            ' The last-save time is stamped before any check, so it changes even when the call is
            ' rejected below.
            gLastSaveConfigTime = Now

            'ConfigFileName must have been set by the caller or method can't continue
            DBFilename = gConfigFilename

            ' A whole-configuration save is not handled here; Reload_Database sends that case to
            ' SaveConfigDBReal instead.
            If (DoWhat = DBDoWhat.SaveEverything) Then Return False
            If (SaveThis Is Nothing) Then Return False
            ' HSDB is created on demand so the save methods below always have an instance to call.
            If (HSDB Is Nothing) Then HSDB = New AlvoTrabase
            DBPath = DBFilename.Trim
            ' The database file is checked before any save. With the False argument shown here, a
            ' False return aborts the call without logging.
            If Check_Create_DB(DBPath, False) = False Then
                Return False
            End If

            'Here we map enum to a DB type saving
            'then save the value argument passed to the enum mapped type
            Select Case DoWhat

                Case DBDoWhat.SaveDevice
                    StartTime = Now
                    DEV = DirectCast(SaveThis, DeviceClass)
                    If DEV Is Nothing Then Exit Select
                    Dim DevList As New List(Of DeviceClass)
                    DevList.Add(DEV)
                    ' A reference of 0 and a negative reference are rejected separately only so
                    ' the log message differs; neither case is saved.
                    If (DEV.HSRef = 0) Then
                        WriteMon("Database", "Found a device with a null reference!! " & DEV.HSLocation & " " & DEV.HSLocation2 & " " & DEV.HSName, "", 0, "", 0)
                        Result = False
                    ElseIf (DEV.HSRef < 1) Then
                        WriteMon("Database", "Found a device with a < 1 value!! " & DEV.HSRef.ToString & ":" & DEV.HSLocation & " " & DEV.HSLocation2 & " " & DEV.HSName, "", 0, "", 0)
                        Result = False
                    Else
                        Try
                            StartTime = Now
                            ' SaveDevices takes a list, so the single device is sent as a
                            ' one-element list.
                            Result = HSDB.SaveDevices(DevList)
                        Catch ex As Exception
                            WriteMon("Database", "Error: Database DEVICE update section error " & Err.Number & ", " & Err.Description, "", 0, "", 0)
                            Result = False
                        End Try

                        'update energy object if found in DB
                        Try
                            EnergyObj = DirectCast(EnergyList.Item("K" & DEV.HSRef.ToString), EnergyMod.Energy)
                            If (EnergyObj IsNot Nothing) Then
                                'update
                                EnergyObj.Name = DEV.HSName
                                EnergyObj.Location = DEV.HSLocation
                                EnergyObj.Location2 = DEV.HSLocation2
                                HSDBEnergy.AddUpdateEnergy(EnergyObj)
                            End If
                        Catch ex As Exception
                        End Try
                    End If

                Case DBDoWhat.SaveEvents
                    StartTime = Now
                    EV = DirectCast(SaveThis, EventClass)
                    If (EV Is Nothing) Then Exit Select

                    Dim evList As New List(Of EventClass)
                    ' Defaults are filled in before saving: a missing name becomes "_UnNamed_", a
                    ' group with a null name gets an empty string, and an event with no group
                    ' object has SetEvGroup set to 0.
                    If (EV.Name Is Nothing) Then EV.Name = "_UnNamed_"
                    If (EV.EvGroup IsNot Nothing) Then
                        If EV.EvGroup.Group Is Nothing Then EV.EvGroup.Group = ""
                    Else
                        EV.SetEvGroup = 0
                    End If
                    Try
                        ' An event with no valid reference (below 1) gets a new one from
                        ' EventManager.GenEvRef before it is stored. If that call throws, the
                        ' event is not saved.
                        If (EV.evRef < 1) Then EV.evRef = EventManager.GenEvRef
                    Catch ex As Exception
                        WriteMon("Database", "Error: Event Check: " & ex.Message, "", 0, "", 0)
                        Result = False
                        Exit Select
                    End Try

                    Try
                        evList.Add(EV)
                    Catch ex As Exception
                        WriteMon("Database", "Event Pre-Process Error " & ex.Message, "", 0, "", 0)
                        Result = False
                        Exit Select
                    End Try

                    Try
                        StartTime = Now
                        Result = HSDB.SaveEvents(evList)
                    Catch ex As Exception
                        WriteMon("Database", "Error: Database event update section error " & ex.Message, "", 0, "", 0)
                        Result = False
                    End Try

                ' SaveEventGroup stores one named group. SaveEventGroups takes every group from
                ' EventManager, drops null entries and unused groups, and then saves the rest in
                ' one call.
                Case DBDoWhat.SaveEventGroup, DBDoWhat.SaveEventGroups
                    StartTime = Now
                    Dim evgList As New List(Of EventGroup)

                    If (DoWhat = DBDoWhat.SaveEventGroup) Then
                        EG = DirectCast(SaveThis, EventGroup)
                        If (EG Is Nothing) Then Exit Select
                        ' A group with an empty name is skipped, and Result stays True.
                        If StringIsNullOrEmpty(EG.Group) Then Exit Select
                        evgList.Add(EG)
                    Else
                        evgList = EventManager.GetAllEvGroups
                        ' Removing an item ends the For Each by jumping to Continue Do, and the
                        ' scan then restarts from the first element with Acnt reset to 0. Exit Do
                        ' is reached only after a full pass removes nothing. For example, [A,
                        ' Nothing, B] becomes [A, B] after the first pass and is left unchanged by
                        ' the second.
                        Do
                            Dim Acnt As Integer = 0
                            For Each EG In evgList
                                If (EG Is Nothing) Then
                                    evgList.RemoveAt(Acnt)
                                    Continue Do
                                End If
                                If EventManager IsNot Nothing Then
                                    ' A group that no event uses is deleted from the database and
                                    ' removed from the list, so it is not saved again.
                                    If (EventManager.EvGroupInUse(EG.Group) = False) Then
                                        'remove unused event group from database
                                        Try
                                            If (HSDB.DeleteEventGroup(EG.Group) = False) Then
                                                WriteMon("Warning", "An unused event group was not successfully removed from the database: " & EG.Group, "", 0, "", 0)
                                                Result = False
                                                ' A failed delete stops the whole group save with
                                                ' Result False, and none of the remaining groups are
                                                ' written.
                                                Exit Select 'exit here if there is a DB problem
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        ' An exception thrown by DeleteEventGroup is swallowed,
                                        ' and the group is still removed from the list.
                                        evgList.RemoveAt(Acnt)
                                        Continue Do
                                    End If
                                End If
                                Acnt += 1
                            Next
                            Exit Do
                        Loop
                    End If

                    Try
                        StartTime = Now
                        'should always work
                        Result = HSDB.SaveEventGroups(evgList.ToArray)
                    Catch ex As Exception
                        WriteMon("Database", "Error: Database EVENT GROUP update section error: " & ex.Message, "", 0, "", 0)
                        Result = False
                    End Try

                Case DBDoWhat.SaveCounter
                    StartTime = Now
                    CT = DirectCast(SaveThis, clsCOUNTER)
                    If (CT Is Nothing) Then Exit Select
                    ' A counter with no name is not saved; Result stays True.
                    If StringIsNullOrEmpty(CT.CounterName) Then Exit Select
                    Dim CTLis As New List(Of clsCOUNTER)
                    CTLis.Add(CT)

                    Try
                        StartTime = Now
                        Result = HSDB.SaveCounters(CTLis.ToArray)
                    Catch ex As Exception
                        WriteMon("Database", "Error: Database COUNTER TRIGGER update section error: " & ex.Message, "", 0, "", 0)
                        Result = False
                    End Try

                Case DBDoWhat.SaveTimer
                    StartTime = Now
                    T = DirectCast(SaveThis, clsTIMER)
                    If (T Is Nothing) Then Exit Select
                    ' A timer with no name is not saved; Result stays True.
                    If StringIsNullOrEmpty(T.TimerName) Then Exit Select
                    Dim TIs As New List(Of clsTIMER)
                    TIs.Add(T)

                    Try
                        StartTime = Now
                        Result = HSDB.SaveTimers(TIs.ToArray)
                    Catch ex As Exception
                        WriteMon("Database", "Error: Database TIMER TRIGGER update section error: " & ex.Message, "", 0, "", 0)
                        Result = False
                    End Try

                Case DBDoWhat.SaveCategories
                    ' The return value of SaveCategories is not checked, so this case always
                    ' leaves Result as True.
                    HSDB.SaveCategories()

            End Select

            ' Every failure path has already logged its own detail; this adds one summary line to
            ' the log.
            If (Result = False) Then
                WriteMon("Database", "There were errors generated during the save of the database item.  " & _
                         "Please consult this log for more details and report any data loss to BravoBex Technologies.", "", 0, "", 0)
            End If
            Return Result

        End Function

        ''' <summary>
        ''' Rebuilds the configuration database file and returns an empty string on success or an
        ''' error message on failure. The steps run in a fixed order: back up, delete, recreate,
        ''' then optionally repopulate. The current file is deleted only after its backup copy
        ''' succeeds, so a failed copy leaves the original file in place.
        ''' </summary>
        Public Function Reload_Database(ByVal SaveData As Boolean) As String
            Dim bkupname As String = ""

            bkupname = GetBackupFileName(gConfigFilename)
            ' An empty name from GetBackupFileName means no backup slot could be found, so the
            ' rebuild stops before touching the config file.
            If (bkupname = "") Then
                WriteMon("ERROR", "Error establishing backup filename for current config file - please use SAVE AS now to save your configuration.", "", 0, "", 0)
                Return "Error establishing backup filename for current config file - please use SAVE AS now to save your configuration."
            End If

            ' Any older file in the chosen backup slot is removed first, because File.Copy without
            ' the overwrite flag fails when the target already exists.
            If IO.File.Exists(FixPath(bkupname)) Then IO.File.Delete(FixPath(bkupname))
            Try
                IO.File.Copy(FixPath(gConfigFilename), FixPath(bkupname))
            Catch ex As Exception
                WriteMon("ERROR", "Error copying current config file to backup file, please use SAVE AS now to save your configuration.", "", 0, "", 0)
                WriteMon("ERROR", "Error is " & ex.Message & " for file " & bkupname, "", 0, "", 0)
                Return "Error copying current config file to backup file, Error is " & ex.Message & " for file " & bkupname
            End Try
            Try
                IO.File.Delete(FixPath(gConfigFilename))
            Catch ex As Exception
                WriteMon("ERROR", "Error deleting current configuration file, please use SAVE AS now to save your configuration.", "", 0, "", 0)
                WriteMon("ERROR", "Error is " & ex.Message & " for file " & gConfigFilename, "", 0, "", 0)
                Return "Error deleting current configuration file, Error is " & ex.Message & " for file " & gConfigFilename
            End Try

            If (HSDB Is Nothing) Then HSDB = New AlvoTrabase
            Dim DBPath As String = gConfigFilename.Trim
            ' With the old file deleted, Check_Create_DB is expected to produce a fresh database
            ' at the same path.
            If Check_Create_DB(DBPath, False) = False Then
                Return "Error creating configuration database for file " & gConfigFilename & " - please use SAVE AS now to save your configuration."
            End If

            ' When SaveData is True, the in-memory configuration is written into the new file as a
            ' full save. Pending queued saves are dropped and the in-save flag is cleared first,
            ' so the full write is not followed by stale single-item writes.
            If SaveData = True Then
                DBLoaded = True
                If ((DataBaseQ.Count > 0) Or (gInConfigSave)) Then
                    DataBaseQ.Clear()
                    gInConfigSave = False
                End If
                Dim result As Boolean = SaveConfigDBReal(gConfigFilename, True, DBDoWhat.SaveEverything)
                If (result = False) Then
                    Return "Error saving configuration database - check your data and save using 'Save As...' immediately."
                End If
            End If
            Return ""

        End Function
        ''' <summary>
        ''' Copies the current config file to the next rotating backup name without changing the
        ''' original. It returns an empty string on success or a message containing the error on
        ''' failure.
        ''' </summary>
        Public Function Backup_Database_Real() As String
            Dim bkupname As String = ""

            bkupname = FixPath(GetBackupFileName(gConfigFilename))
            If bkupname = "" Then Return "Error establishing backup filename for current config file - please use SAVE AS now to save your configuration."
            Try
                ' An existing backup in the chosen slot is deleted so the copy, which does not
                ' overwrite, can succeed.
                If IO.File.Exists(bkupname) Then IO.File.Delete(bkupname)
                IO.File.Copy(gConfigFilename, bkupname)
            Catch ex As Exception
                WriteMon("ERROR", "Error copying current config file to backup file, please use SAVE AS now to save your configuration.", "", 0, "", 0)
                WriteMon("ERROR", "Error is " & ex.Message & " for file " & bkupname, "", 0, "", 0)
                Return "Error copying current config file to backup file, please use SAVE AS now to save your configuration." & vbCrLf & _
                    "Error is " & ex.Message & " for file " & bkupname
            End Try

            Return ""

        End Function
        ''' <summary>
        ''' Picks the backup path for CurrConfig in the same folder as that file. It uses the first
        ''' unused numbered slot, or, when every slot is taken, the slot whose file has the oldest
        ''' last-write time. For example, "C:\Data\Home.hsd" with Home_1.hsd and Home_2.hsd present
        ''' and Home_3.hsd missing gives "C:\Data\Home_3.hsd". An empty string is returned when no
        ''' folder separator or usable name can be found.
        ''' </summary>
        Public Function GetBackupFileName(ByVal CurrConfig As String) As String
            'path, just return in the same directory as the original config file.

            Dim cfgpath As String = ""
            Dim filename As String = ""
            Dim bkupfile As String = ""
            Dim i As Integer, Ln As Integer
            Try
                Dim bkupnumber As Integer, startnum As Integer = 0
                Dim outdate As Date, tdate As Date
                ' tdate starts as a far-future date, so the first existing backup always counts as
                ' the oldest seen so far.
                tdate = #4/1/2099 12:00:00 AM#
                Try
                    ' The name is scanned backwards for the last "\" or "/"; i stops at that
                    ' position, and the folder part (including the separator) is split from the
                    ' file name.
                    For i = CurrConfig.Length To 1 Step -1
                        If (Mid(CurrConfig, i, 1)) = "\" Or (Mid(CurrConfig, i, 1) = "/") Then Exit For
                    Next
                Catch ex As Exception
                End Try
                If i = 1 Then
                    Return ""
                Else
                    cfgpath = Left(CurrConfig, i)
                    filename = Mid(CurrConfig, i + 1)
                    If filename.Length < 5 Then Return "" 'we probably can't continue.
                    ' The last four characters of the file name are dropped, for example
                    ' "Home.hsd" becomes "Home", and the numbered suffix plus ".hsd" is added
                    ' below.
                    filename = Left(filename, filename.Length - 4)
                End If
                bkupnumber = 1 'start backup num
                'get the max number of monthly backups we are using
                Ln = Convert.ToInt32(Val(GetSettingWithFile("", "Database", "Backup_Copies", "10", "")))
                ' The Backup_Copies setting is used as the number of slots; a value below 1 or
                ' above 50 falls back to 10.
                If Ln < 1 Or Ln > 50 Then Ln = 10

                Try
                    While bkupnumber < (Ln + 1)
                        'try to find existing files with the name XXX_YYY.YYY, or if not found, start with 1
                        bkupfile = cfgpath & filename & "_" & bkupnumber.ToString & ".hsd"
                        If IO.File.Exists(FixPath(bkupfile)) Then
                            outdate = IO.File.GetLastWriteTime(bkupfile)
                            ' Because the comparison is greater than or equal, slots with equal
                            ' timestamps go to the higher slot number.
                            If DateDiff(DateInterval.Second, outdate, tdate) >= 0 Then
                                tdate = outdate
                                startnum = bkupnumber
                            End If
                        Else
                            'Here we found a file id number not used yet
                            'use this one
                            startnum = bkupnumber
                            Exit While
                        End If
                        bkupnumber += 1
                    End While
                Catch ex As Exception
                    startnum = 0
                End Try
                If startnum = 0 Then Return ""

                bkupfile = cfgpath & filename & "_" & startnum.ToString & ".hsd"

                Try
                    ' write a readme to inform user as to the new location of the database backup directory
                    Dim path As String = FixPath(cfgpath & "Backup\ReadMe.txt")
                    ' The note is written only if a Backup subfolder already exists next to the
                    ' config file and the note is not there yet. Any failure here is ignored
                    ' because it does not affect the returned name.
                    If IO.Directory.Exists(FixPath(cfgpath & "\Backup")) Then
                        If Not IO.File.Exists(path) Then
                            Dim s As String = "Configuration database backups are now kept in the same data folder that the original database file was located in."
                            s = vbCrLf & vbCrLf & s & vbCrLf & vbCrLf
                            My.Computer.FileSystem.WriteAllText(path, s, False)
                        End If
                    End If
                Catch ex As Exception

                End Try
                'return the new name
                Return bkupfile
            Catch ex As Exception
                WriteMon("Error", "Exception getting configuration backup file name: " & ex.Message, "", 0, "", 0)
                Return ""
            End Try

        End Function
        ''' <summary>
        ''' Creates the schema in a new database at dbname and returns the text "Configuration
        ''' Database Created." on success. On failure it returns the SQLite or general exception
        ''' message, so callers must compare the result with that success text.
        ''' </summary>
        Public Function CreateDB(ByVal dbname As String) As String
            'Create a new BravoBex database
            Dim str As String = "Configuration Database Created."
            Dim sql As String = ""
            fDEBUG_DATABASE("CreateDB: " & dbname)

            Dim conn As System.Data.SQLite.SQLiteConnection = Nothing
            Dim cmd As System.Data.SQLite.SQLiteCommand = Nothing
            dbname = FixPath(dbname)
            ' The fixed path is stored in mDBFileName before the connection is opened in exclusive
            ' mode.
            mDBFileName = dbname
            conn = GetConnectionADODB(DBOpenMode.Exclusive, "")
            If conn Is Nothing Then Return "Error, could not open/create the BravoBex database."

            Try

                'create structures and some indexes

                sql = "CREATE TABLE [Control]("
                sql += "[ID] integer NOT NULL UNIQUE,"
                sql += "[Database_Version] integer NOT NULL UNIQUE"
                sql += ");"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' Control holds one row with ID 1; GetDBVersion later reads Database_Version from
                ' exactly that row.
                sql = "INSERT INTO [Control] ("
                sql += "[ID],[Database_Version]"
                sql += ") VALUES ("
                sql += "1, 20130227"
                sql += ");"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()


                ' Several statements are joined into one command text; System.Data.SQLite runs
                ' each statement in turn. The table and its indexes are therefore created by one
                ' ExecuteNonQuery call.
                sql = "CREATE TABLE [Devices] ("
                sql += "[ref] integer PRIMARY KEY NOT NULL UNIQUE,"
                sql += "[name] text,"
                sql += "[location] text,"
                sql += "[location2] text,"
                sql += "[Last_Change] datetime,"
                sql += "[devValue] real NOT NULL,"
                sql += "[devString] text,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                sql += "CREATE INDEX [IX_location2] ON [Devices] ([location2]);"
                sql += "CREATE INDEX [IX_location] ON [Devices] ([location]);"
                sql += "CREATE INDEX [IX_name] ON [Devices] ([name]);"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = "CREATE TABLE [StatusPageData] ("
                sql += "[ID] integer PRIMARY KEY AUTOINCREMENT NOT NULL,"
                sql += "[User] text NOT NULL,"
                sql += "[ContainerID] text NOT NULL,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                sql += "CREATE INDEX [IX_containerid] ON [StatusPageData] ([ContainerID]);"
                sql += "CREATE INDEX [IX_user] ON [StatusPageData] ([User]);"
                sql += "CREATE INDEX [IX_both] ON [StatusPageData] ([User],[ContainerID]);"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' EventGroups, Timers and Counters are keyed by a separate UCASE column, with the
                ' display name in its own column, so uniqueness depends on what the save routines
                ' write into the key column.
                sql = "CREATE TABLE [EventGroups] ("
                sql += "[GroupUCASE] text PRIMARY KEY NOT NULL UNIQUE,"
                sql += "[Group] text NOT NULL,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                sql += "CREATE INDEX [IX_Group] ON [EventGroups] ([Group]);"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = "CREATE TABLE [Timers] ("
                sql += "[TimerNameUCASE] text PRIMARY KEY NOT NULL UNIQUE,"
                sql += "[TimerName] text NOT NULL,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                sql += "CREATE INDEX [IX_TimerName] ON [Timers] ([TimerName]);"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = "CREATE TABLE [Counters] ("
                sql += "[CounterNameUCASE] text PRIMARY KEY NOT NULL UNIQUE,"
                sql += "[CounterName] text NOT NULL,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                sql += "CREATE INDEX [IX_CounterName] ON [Counters] ([CounterName]);"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' Events are keyed by evref, the same reference DoDBConfigItemReal assigns via
                ' GenEvRef when it is below 1.
                sql = "CREATE TABLE [Events] ("
                sql += "[evref] integer PRIMARY KEY NOT NULL,"
                sql += "[name] text,"
                sql += "[group] text,"
                sql += "[type] text,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                sql += "CREATE UNIQUE INDEX [IX_evref_ev] ON [Events] ([evref]);"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = "CREATE TABLE [ZWRoot] ("
                sql += "[NodeID] integer PRIMARY KEY NOT NULL UNIQUE,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' Unlike the other named tables, ZWScenes is keyed by SceneName itself, and its
                ' uppercase copy is only indexed.
                sql = "CREATE TABLE [ZWScenes] ("
                sql += "[SceneName] text PRIMARY KEY NOT NULL,"
                sql += "[SceneNameUCASE] text NOT NULL,"
                sql += "[object_version] real,"
                sql += "[object_data] blob"
                sql += ");"
                sql += "CREATE INDEX [IX_SceneNameUCASE] ON [ZWScenes] ([SceneNameUCASE]);"
                cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()


                Return str 'return indication that the database was created successfully

            Catch sqlx As SQLiteException
                WriteMon("Database", "SQL Error creating database on " & Erl().ToString & _
                    ", = " & sqlx.Message, "", 0, "", 0)
                Return sqlx.Message
            Catch ex As Exception
                WriteMon("Database", "General Exception Error creating database on " & Erl().ToString & _
                    ", = " & ex.Message, "", 0, "", 0)
                Return ex.Message
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try


        End Function

        ''' <summary>
        ''' Compacts the configuration database with SQLite VACUUM, which rebuilds the file and
        ''' drops unused pages. It returns False if no connection can be opened or the command
        ''' throws.
        ''' </summary>
        Private Function VacuumBravoBexDB() As Boolean
            ' Bit 256 of gDebug turns on debug logging for the database.
            If (gDebug And 256) = 256 Then WriteDebugLog("VacuumBravoBexDB)", 256, False, False, False, False, False)

            Dim conn As System.Data.SQLite.SQLiteConnection = Nothing
            Dim cmd As System.Data.SQLite.SQLiteCommand = Nothing
            conn = GetConnectionADODB(DBOpenMode.ReadWrite, "")
            If conn Is Nothing Then Return False
            Try
                cmd = conn.CreateCommand()
                cmd.CommandText = "VACUUM"
                cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                WriteMon("Error", "BravoBex Database Vacuum Error: " & ex.Message, "", 0, "", 0)
                Return False
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' Reads Database_Version from the Control row with ID 1 and returns -1 when the
        ''' connection, the row or the column is missing or an error occurs. InvalidDatabase is set
        ''' to False only when the column is actually found.
        ''' </summary>
        Public Function GetDBVersion(ByRef InvalidDatabase As Boolean) As Integer
            'Returns the current Database version from the Control table where ID=1.
            'The database version 20130227=February 27, 2013 (Yr Mo Day)
            'or this routine will return -1 on error or missing value
            Dim i As Integer = -1
            ' Starting as True means every early return reports the database as invalid without
            ' further assignments.
            InvalidDatabase = True

            Dim conn As System.Data.SQLite.SQLiteConnection = Nothing
            Dim cmd As System.Data.SQLite.SQLiteCommand = Nothing
            Dim rs As SQLiteDataReader = Nothing
            conn = GetConnectionADODB(DBOpenMode.Read, "")
            If conn Is Nothing Then Return -1

            Try

                cmd = conn.CreateCommand()
                cmd.CommandText = "select * from Control WHERE ID = 1"
                rs = cmd.ExecuteReader
                If rs.HasRows Then
                    While rs.Read
                        ' The column is matched by its lowercase name rather than by position, so
                        ' a change in column order in Control does not matter.
                        For fld As Integer = 0 To rs.FieldCount - 1
                            If (rs.GetName(fld).ToLower = "database_version") Then
                                ' ReadDB is given i along with the reader and column index, and
                                ' the value it leaves in i is returned below.
                                ReadDB(i, rs, fld)
                                InvalidDatabase = False
                                Exit For
                            End If
                        Next
                    End While
                    rs.Close()
                    Return i
                End If
                ' No matching row means the file has no version stamp, so -1 is returned with
                ' InvalidDatabase still True.
                rs.Close()
                Return -1

            Catch ex As Exception
                fDEBUG_DATABASE("Exception in GetDBVersion: " & ex.Message)
                InvalidDatabase = True
                Return -1
            Finally
                cmd.Dispose()
                conn.Close()
                conn.Dispose()
            End Try

        End Function

    End Class

End Namespace
