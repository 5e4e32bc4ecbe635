Imports System.IO
Imports System.Threading
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler.HSPI_HSTOUCH.FoscamFinder

Public Class BackupManager

    Private Shared CloudBackupFilesList As ConnectionInfo.BackupFilesList

    Public Class restore_item
        Public restore_time As String = ""
        Public restore_file As String = ""

        Sub New(ByVal rtime As String, rfile As String)
            restore_time = rtime
            restore_file = rfile
        End Sub

    End Class
    Public Shared Property backup_status As String = "Ready"
    Public Shared Property restore_error As String = ""
    Public Shared Property backup_progress As Integer
    Public Shared Property backup_is_running As Boolean
    Public Shared Property restore_File As String = ""
    Public Shared Property restore_prep_progress As Integer
    Friend Shared DownloadProcess As WebDownloadFileWithProgress
    Public Shared Property upload_file_complete As Boolean

    Private Structure thread_parms
        Public local As Boolean
    End Structure

    Public Shared Sub Init()
        Try
            gAutoBackupStartTime = Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupStartTime", "3:00").Trim
        Catch ex As Exception
        End Try

        Try
            gAutoBackup = Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackup", "False").Trim
        Catch ex As Exception
        End Try
        Try
            gAutoCloudBackup = Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoCloudBackup", "False").Trim
        Catch ex As Exception
        End Try

        Try
            gAutoBackupDays = CInt(Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupDays", "1").Trim)
        Catch ex As Exception
        End Try

        Try
            gAutoBackupFolder = Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupFolder", "default").Trim
        Catch ex As Exception
        End Try

        Try
            gAutoBackupMaxToKeep = CInt(Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gAutoBackupMaxToKeep", "1").Trim)
        Catch ex As Exception
        End Try

        ' the default backup folder (html\backups\) is not shipped: it is made here at the start
        Try
            Directory.CreateDirectory(BackupFolder(True))
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function BackupFolder(Optional ByVal force_default As Boolean = False) As String
        If force_default = True Or gAutoBackupFolder.ToLower = "default" Or gAutoBackupFolder.Trim = "" Then
            Return Global_Utils.FixPath(gExePath & "\html\backups\")
        Else
            Dim tmp As String = gAutoBackupFolder
            If Not tmp.EndsWith("\") And Not tmp.EndsWith("/") Then tmp = tmp & "\"
            Return Global_Utils.FixPath(tmp)
        End If
    End Function

    Public Shared Function auto_backup_time() As String
        Return gAutoBackupStartTime.ToString("t")
    End Function

    Public Shared Function last_local_backup() As String
        Try
            Dim lister As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(BackupFolder(), "*.zip")
            Dim time As Date = Date.MinValue
            For Each thing In lister
                Dim change_time As Date = System.IO.File.GetCreationTime(thing)
                If change_time > time Then
                    time = change_time
                End If
            Next
            Return CStr(time)
        Catch

        End Try
        Return ""
    End Function

    Public Shared Function available_cloud_restore_dates() As String
        Try
            Dim restore_dates As New Dictionary(Of String, String)
            Dim files As ConnectionInfo.BackupFilesList = myhs.MyHSConnection.BackupFilesListRequest
            CloudBackupFilesList = files
            For Each file As ConnectionInfo.BackupFilesListItem In files.files
                Try
                    Dim tmp As String = "[" & file.filedate.Year.ToString & "," & (file.filedate.Month - 1.ToString) & "," & (file.filedate.Day.ToString) & "]" ' backup month is with 1 = jan
                    If Not restore_dates.ContainsKey(tmp) Then
                        restore_dates.Add(tmp, tmp)
                    End If
                Catch
                End Try
            Next
            Return "disable: [true," & String.Join(",", restore_dates.Select(Function(x) x.Key)) & "]"
        Catch
        End Try
        Return "disable: []"
    End Function

    Public Shared Function available_restore_dates() As String
        Try
            ' here we will enumerate the files subdir and find only json files
            ' we will then ensure the zip file specified in the json preset, then add the date to the list
            Dim restore_dates As New Dictionary(Of String, String)
            Dim tmp As FileDesc
            Dim lister As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(BackupFolder(), "*.json")

            ' tell json to read no type names and to ignore null and default values
            Dim json_settings As New JsonSerializerSettings
            json_settings.TypeNameHandling = TypeNameHandling.None
            json_settings.NullValueHandling = NullValueHandling.Ignore
            json_settings.DefaultValueHandling = DefaultValueHandling.Ignore

            For Each f_path In lister
                Try
                    tmp = JsonConvert.DeserializeObject(Of FileDesc)(File.ReadAllText(f_path), json_settings)
                    If System.IO.File.Exists(BackupFolder() & tmp.Filename) Then
                        ' ok, we have ourselves a valid json and the zip file
                        Try
                            Dim tmp_date As String = "[" & tmp.BackupDate.Year.ToString & "," & (tmp.BackupDate.Month - 1.ToString) & "," & (tmp.BackupDate.Day.ToString) & "]" ' backup month is with 1 = jan
                            If Not restore_dates.ContainsKey(tmp_date) Then
                                restore_dates.Add(tmp_date, tmp_date)
                            End If
                        Catch
                        End Try
                    End If
                Catch
                End Try
            Next

            Return "disable: [true," & String.Join(",", restore_dates.Select(Function(x) x.Key)) & "]"

        Catch
        End Try
        Return "disable: []"
    End Function


    Public Shared Function GetCloudRestoreList(ByVal restore_date As Date) As List(Of restore_item)
        Dim results As New List(Of restore_item)
        Try
            For Each file As ConnectionInfo.BackupFilesListItem In CloudBackupFilesList.files
                Try
                    If restore_date.Year = file.filedate.Year And restore_date.Month = file.filedate.Month And restore_date.Day = file.filedate.Day Then
                        ' add to results, contains the time and the file name
                        results.Add(New restore_item(file.filedate.ToString("t"), file.filename))
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
        Return results
    End Function

    Public Shared Function GetRestoreList(ByVal restore_date As Date) As List(Of restore_item)
        Dim results As New List(Of restore_item)
        Try

            Dim tmp As FileDesc
            Dim lister As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(BackupFolder(), "*.json")

            ' tell json to read no type names and to ignore null and default values
            Dim json_settings As New JsonSerializerSettings
            json_settings.TypeNameHandling = TypeNameHandling.None
            json_settings.NullValueHandling = NullValueHandling.Ignore
            json_settings.DefaultValueHandling = DefaultValueHandling.Ignore

            For Each f_path In lister
                Try
                    tmp = JsonConvert.DeserializeObject(Of FileDesc)(File.ReadAllText(f_path), json_settings)
                    If System.IO.File.Exists(BackupFolder() & tmp.Filename) Then
                        ' ok, we have ourselves a valid json and the zip file
                        Try
                            If restore_date.Year = tmp.BackupDate.Year And restore_date.Month = tmp.BackupDate.Month And restore_date.Day = tmp.BackupDate.Day Then
                                ' add to results, contains the time and the file name
                                results.Add(New restore_item(tmp.BackupDate.ToString("t"), tmp.Filename))
                            End If
                        Catch
                        End Try
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
        Return results
    End Function

    Public Shared Function BackupConfigStart(local As Boolean) As String
        Try

            ' does the backup folder actually exist?
            If Not System.IO.Directory.Exists(BackupFolder()) Then
                Return "Specified backup folder: " & BackupFolder() & " does not exist, backup not started."
            End If

            WriteMon(ELogType.Info, "HomeSeer", "Data backup has started, events will not run while backup is running")
            If backup_is_running Then
                WriteMon(ELogType.Info, "HomeSeer", "A data backup is already running, backup not started.")
                Return "A back up is already in progress"
            Else

                backup_is_running = True
                Dim BackupConfigThread As New Thread(AddressOf BackupConfigProc)

                Dim tth As New thread_parms
                tth.local = local
                BackupConfigThread.Start(tth)
            End If
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", "Error in setting up for backup: " & ex.Message)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Checks if we should start the backup procedures
    ''' </summary>
    Public Shared Sub CheckTimeToBackup(ByVal TimeCheck As DateTime)
        Try
            Dim auto_backup As Boolean = False
            Dim switch As Boolean = False
            If gAutoBackup = False And gAutoCloudBackup = False Then Exit Sub

            If gAutoBackup Then

                Select Case TimeCheck.DayOfWeek
                    Case DayOfWeek.Monday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_MON) <> 0 Then auto_backup = True
                    Case DayOfWeek.Tuesday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_TUE) <> 0 Then auto_backup = True
                    Case DayOfWeek.Wednesday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_WED) <> 0 Then auto_backup = True
                    Case DayOfWeek.Thursday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_THU) <> 0 Then auto_backup = True
                    Case DayOfWeek.Friday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_FRI) <> 0 Then auto_backup = True
                    Case DayOfWeek.Saturday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_SAT) <> 0 Then auto_backup = True
                    Case DayOfWeek.Sunday
                        If (gAutoBackupDays And BACK_DAYS.BACKUP_DAY_SUN) <> 0 Then auto_backup = True
                End Select

                If auto_backup = True Then
                    If gAutoBackupStartTime.Hour = TimeCheck.Hour And gAutoBackupStartTime.Minute = TimeCheck.Minute Then switch = True Else auto_backup = False
                End If
            End If

            If gAutoCloudBackup And switch = False And gMyHomeSeerEnabled Then

                ' get backup interval and time
                If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                    myhs.MyHSConnection.SubscriptionRequest(True)
                    If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                        WriteMon(ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information is not available, check your MyHS account")
                        Exit Sub
                    End If
                End If
                Dim retBackupInterval As ConnectionInfo.eBackupInterval
                Dim retBackupIntervalTime As String = ""
                Dim time_result As DateTime

                Try
                    retBackupInterval = myhs.MyHSConnection.SubscriptionReturn.BackupInterval
                Catch ex As Exception
                    WriteMon(ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval is not available, check your MyHS account")
                    Exit Sub
                End Try
                Try
                    retBackupIntervalTime = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalTime
                Catch ex As Exception
                    WriteMon(ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval time is not available, check your MyHS account")
                    Exit Sub
                End Try

                Select Case retBackupInterval
                    Case ConnectionInfo.eBackupInterval.Daily
                        auto_backup = True ' this is our check, if its switched to true we back up according to our scheme
                    Case ConnectionInfo.eBackupInterval.Monthly
                        If TimeCheck.Day = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue Then
                            ' then we back up on this day according to our scheme
                        Else
                            Exit Sub
                        End If
                    Case ConnectionInfo.eBackupInterval.Weekly
                        If TimeCheck.DayOfWeek = CInt(myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue) Then
                            ' then we back up on this day according to our scheme
                        Else
                            Exit Sub
                        End If
                End Select

                If Date.TryParse(retBackupIntervalTime, time_result) Then
                    ' we may have a start time
                    If TimeCheck.Hour = time_result.Hour And TimeCheck.Minute = time_result.Minute Then
                        ' then we back up now according to our scheme
                        auto_backup = True
                    Else
                        Exit Sub ' not time to back up, so exit this
                    End If
                Else
                    WriteMon(ELogType.Warning, "HomeSeer", "Unable to perform cloud backup as subscription information for the backup interval time is not valid, check your MyHS account")
                    Exit Sub ' something went wrong here
                End If

            End If

            If auto_backup And (switch Or gMyHomeSeerEnabled) Then
                WriteMon(ELogType.Info, "HomeSeer", "Scheduled cloud backup has started.")
                If BackupConfigStart(switch) <> "" Then
                    WriteMon(ELogType.Warning, "HomeSeer", "Scheduled backup did not run, see log for errors")
                End If
            End If

        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", "Scheduled backup did not run: " & ex.Message)
        End Try
    End Sub

    Public Shared Sub RestorePrepCloud(ByVal BackupFile As String)
        restore_error = ""
        restore_File = BackupFile
        restore_prep_progress = 10
        Dim restoreprep_thread As New Thread(AddressOf RestorePrepCloudProc)
        restoreprep_thread.Start()
    End Sub

    Private Shared Sub RestorePrepCloudProc()
        Try
            If myhs.MyHSConnection.BackupFilePrepRequest(restore_File) = ConnectionInfo.eBackupFilePrepResponse.OK Then
                ' all good we will now download the file
                DownloadProcess = New WebDownloadFileWithProgress
                If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                    restore_error = "Unable to download backup file, subscription info not available"
                    WriteMon(ELogType.Error, "HomeSeer", "Unable to download backup file, subscription info not available.")
                    Exit Sub
                End If
                Dim srv As String = myhs.MyHSConnection.SubscriptionReturn.TunnelServer
                DownloadProcess.DownloadData("https://" & srv & "/files/" & restore_File & "?backupfilerequest=" & restore_File, "", "", BackupFolder() & restore_File)
                Do
                    Thread.Sleep(10)
                Loop Until DownloadProcess.busy = False

                RestorePrepProc()

            Else
                restore_error = "Backup file could not be prepared for download"
                WriteMon(ELogType.Error, "HomeSeer", "Backup file could not be prepared for download.")
            End If
        Catch ex As Exception
            restore_error = "Error downloading backup file: " & ex.Message
            WriteMon(ELogType.Error, "HomeSeer", "Downloading backup file: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This will execute a restore prep as a thread based process, check restore_prep_progress to see the progress
    ''' </summary>
    Public Shared Sub RestorePrep(ByVal BackupFile As String)
        restore_error = ""
        restore_File = BackupFile
        restore_prep_progress = 10
        Dim restoreprep_thread As New Thread(AddressOf RestorePrepProc)
        restoreprep_thread.Start()
    End Sub

    ''' <summary> 
    ''' This will do the actual file system work of extracting the backup files and subfiles watch prepping
    ''' for a restart into a "restoration mode"
    ''' </summary>
    Public Shared Sub RestorePrepProc()

        Dim f As String = restore_File
        ' delete the restore folder
        Try
            Directory.Delete(FixPath(gExePath & "\RestoreConfig"), True)
        Catch
        End Try

        ' do we just have a file name or an actual path
        If Not f.Contains("\") And Not f.Contains("/") Then
            f = BackupFolder() & f
        End If

        If Not System.IO.Directory.Exists(Global_Utils.FixPath(gExePath & "\RestoreConfig")) Then
            Try
                Directory.CreateDirectory(FixPath(gExePath & "\RestoreConfig"))
            Catch ex As Exception
                restore_error = "Error creating directory: " & ex.Message
                Exit Sub
            End Try
        End If

        ' copy the backup file to the destination
        Try
            System.IO.File.Copy(f, FixPath(gExePath & "\RestoreConfig\" & System.IO.Path.GetFileName(f)), True)
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Copying restore file to its destination: " & ex.Message, "", 0, "HomeSeer", 0, True)
            restore_error = "Copying restore file to its destination: " & ex.Message
            Exit Sub
        End Try
        restore_prep_progress = 20

        ' now lets extract the backup file, we have a root zip file, four sub zip files and a json file containing
        ' the backup info. The four zip files will each contain particular files that overlay over the existing files.
        ' in the event of a FULL restore all sub zip files will overlay their contents into their relavent folders
        ' in the event of a Partial restore we only overlay our files for the bits we want to restore, Data, Config etc
        Try
            ' we expect to have root zip file
            ' unzipped files will be HTML.zip, scripts.zip, Data.Zip and config.zip
            ' extract these
            ' ignore the json

            Zip.Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\" & System.IO.Path.GetFileName(f)), FixPath(gExePath & "\RestoreConfig\"), False, True)
            restore_prep_progress = 30
            Zip.Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\Data.zip"), FixPath(gExePath & "\RestoreConfig\Data"), False, True)
            restore_prep_progress = 50
            Zip.Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\Config.zip"), FixPath(gExePath & "\RestoreConfig\Config"), False, True)
            restore_prep_progress = 70
            Zip.Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\scripts.zip"), FixPath(gExePath & "\RestoreConfig\scripts"), False, True)
            restore_prep_progress = 80
            Zip.Updater_UnZipFile(FixPath(gExePath & "\RestoreConfig\html.zip"), FixPath(gExePath & "\RestoreConfig\html"), False, True)

            ' chances are we just deleted all of our html folder, we need to look at the extracted
            ' directory as it may not contain a full html dir if its just user dashes, so we need to
            ' check for a file to see if the html folder is truely empty

            If Not File.Exists(FixPath(gExePath & "\RestoreConfig\html\devices.html")) Then
                ' mmm, then lets just delete the html folder entirely
                Try
                    Directory.Delete(FixPath(gExePath & "\RestoreConfig\html"), True)
                Catch
                End Try
            End If

            restore_prep_progress = 100
        Catch ex As Exception
            restore_error = "Error unzipping backup file: " & ex.Message
            WriteMon(ELogType.Error, "HomeSeer", "Error unzipping backup file: " & ex.Message)
        End Try

        ' we are all set for restore, the system will be restarted, we make the changes during startup

        restore_prep_progress = 100
    End Sub

    ''' <summary>
    ''' Puts a prepared restore in place; the start-up calls it before the configuration is read.
    ''' The folders that RestorePrepProc extracted into RestoreConfig (Data, Config, scripts and, when
    ''' it holds a full set of pages, html) overlay the program's folders of the same names file by
    ''' file; RestoreConfig is then removed, so a restore is put in place once.
    ''' </summary>
    Public Shared Sub ApplyRestore()
        Dim restore_dir As String = FixPath(gExePath & "\RestoreConfig")
        If Not Directory.Exists(restore_dir) Then Exit Sub
        WriteMon(ELogType.Info, "Restore", "Restoring the configuration from the prepared backup")
        For Each folder As String In New String() {"Data", "Config", "scripts", "html"}
            Dim src As String = FixPath(restore_dir & "\" & folder)
            If Not Directory.Exists(src) Then Continue For
            For Each f As String In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
                Try
                    Dim dest As String = FixPath(gExePath & "\" & folder & "\" & FixPath(f).Substring(src.Length))
                    Directory.CreateDirectory(Path.GetDirectoryName(dest))
                    File.Copy(f, dest, True)
                Catch ex As Exception
                    WriteMon(ELogType.Error, "Restore", "Restoring " & f & ": " & ex.Message)
                End Try
            Next
        Next
        Try
            Directory.Delete(restore_dir, True)
        Catch ex As Exception
            WriteMon(ELogType.Error, "Restore", "Removing the restore folder: " & ex.Message)
        End Try
    End Sub

    Private Shared Sub PruneBackups()
        ' we want to keep this number of backups
        Dim max_loops As Integer = 0
        Try
            Do
                ' found less files than the setting, then OK
                Dim lister As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(BackupFolder(), "*.zip")
                If lister.Count <= gAutoBackupMaxToKeep Then Exit Do

                max_loops += 1
                If max_loops > 10 Then ' do not loop over damaged backup folders, set a low limit
                    Exit Do
                End If

                ' go over these, find the oldest file and delete it, then re-query
                Dim time As Date = Date.Now
                Dim thing_to_delete As String = ""
                For Each thing In lister
                    Dim change_time As Date = System.IO.File.GetCreationTime(thing)
                    If change_time < time Then
                        time = change_time
                        thing_to_delete = thing
                    End If
                Next
                If thing_to_delete <> "" Then
                    ' delete it
                    Try
                        File.Delete(thing_to_delete)
                    Catch ex As Exception
                        WriteMon(ELogType.Error, "HomeSeer", "Pruning backup files: " & ex.Message)
                        Exit Do
                    End Try
                    Try
                        ' try delete the json file also
                        File.Delete(thing_to_delete.Replace(".zip", ".json"))
                    Catch
                    End Try
                End If
            Loop
        Catch ex As Exception
            WriteMon(ELogType.Error, "HomeSeer", "Pruning backup files: " & ex.Message)
        End Try
    End Sub

    Public Shared Sub CreateUploadfileJson(ByVal sDest As String)
        Dim sFile As String = (BackupFolder() & sDest).Replace(".zip", ".json")
        Dim fd As New FileDesc
        fd.BackupDate = Date.Now
        fd.BackupType = BackupTypes.DATA
        fd.Filename = sDest
        fd.FileType = FileTypes.BACKUP
        fd.LicenseID = clsRegister.GetLicenseID("hs4")
        fd.md5sum = ""  ' lets not write this, it will add files size to the json, statistically impossible to get an md5sum the same as a zipped json file
        fd.FileSize = 0 ' lets not write this, it will change the file size the json was saved at anyway
        ' remember to update the json occasionally

        Dim tmp As JsonSerializerSettings = New JsonSerializerSettings()
        tmp.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat

        Dim text As String = JsonConvert.SerializeObject(fd, tmp)
        Try
            File.WriteAllText(sFile, text)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The main backup process, this runs as a thread
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub BackupConfigProc(th_parms As thread_parms)
        Try

            ' check to see we have enough space, at least 1 GB
            Dim free_space As Long = GetFreeDiskSpace()
            If free_space < 1000000000 And free_space <> -1 Then
                WriteMon(ELogType.Warning, "HomeSeer", "Cannot backup, not enough free space on drive")
                backup_status = "Cannot run, not enough drive space"
                backup_is_running = False
                Exit Sub
            End If

            backup_progress = 0
            gPauseSystem = True

            backup_status = "Running"
            backup_is_running = True

            Dim bwatch As New Stopwatch
            bwatch.Start()
            Console.WriteLine("Backup started...")

            BackupChangeEvent(Enums.eBackupChangeEvent.BackupStarted)
            Do
                Thread.Sleep(10)
            Loop Until hsiface.cbqueue.Count <= 0 Or bwatch.ElapsedMilliseconds >= 30000

            If Not System.IO.Directory.Exists(Global_Utils.FixPath(gExePath & "\ConfigBackup")) Then
                Try
                    IO.Directory.CreateDirectory(Global_Utils.FixPath(gExePath & "\ConfigBackup"))
                Catch
                End Try
            End If

            If System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\ConfigBackup\Data.zip")) Then
                Try
                    System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\ConfigBackup\Data.zip"))
                Catch
                End Try
            End If

            If System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\ConfigBackup\Config.zip")) Then
                Try
                    System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\ConfigBackup\Config.zip"))
                Catch
                End Try
            End If

            If System.IO.File.Exists(Global_Utils.FixPath(gExePath & "\ConfigBackup\scripts.zip")) Then
                Try
                    System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\ConfigBackup\scripts.zip"))
                Catch
                End Try
            End If


            backup_progress = 10
            ' backup \data to config sub folder
            Try
                CreateFromDirectoryLocal(FixPath(gExePath & "\Data"),
                                            FixPath(gExePath & "\ConfigBackup\Data.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                            Function(fileName As String) True)
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", "Unable to backup Data folder: " & ex.Message)
            End Try

            backup_progress = 30
            'backup \config to config sub folder
            Try
                CreateFromDirectoryLocal(FixPath(gExePath & "\Config"),
                                            FixPath(gExePath & "\ConfigBackup\Config.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                            Function(fileName As String) True)
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", "Unable to backup Config folder: " & ex.Message)
            End Try

            backup_progress = 60
            'backup \scripts to config sub folder
            Try
                CreateFromDirectoryLocal(FixPath(gExePath & "\scripts"),
                                            FixPath(gExePath & "\ConfigBackup\scripts.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                            Function(fileName As String) True)
            Catch ex As Exception
                WriteMon(ELogType.Error, "HomeSeer", "Unable to backup scripts folder: " & ex.Message)
            End Try

            backup_progress = 80
            ' backup \html to config sub folder ( we do not want to include any files created by users except dash boards )
            CreateFromDirectoryLocal(FixPath(gExePath & "\html"),
                                        FixPath(gExePath & "\ConfigBackup\html.zip"), CompressionLevel.Fastest, False, System.Text.Encoding.UTF8,
                                        Function(fileName As String) Not FixPath(fileName).Contains(FixPath("\captures\")) And
                                                                     Not FixPath(fileName).Contains(FixPath("\uploads\")) And
                                                                     Not FixPath(fileName).Contains(FixPath("\backups\")))

            Dim date_file As String = Date.Now.Month.ToString & "_" & Date.Now.Day.ToString & "_" & Date.Now.Year.ToString & "-" & Date.Now.Hour.ToString & "_" & Date.Now.Minute.ToString & "_" & Date.Now.Second.ToString & ".zip"
            backup_progress = 90

            ' zip final filee into backup folder
            Dim sDest As String = BackupFolder() & date_file
            Compression.ZipFile.CreateFromDirectory(FixPath(gExePath & "\ConfigBackup"), sDest)
            ' create backup json
            backup_progress = 95

            ' next we create the json file
            Dim sFile As String = (BackupFolder() & date_file).Replace(".zip", ".json")
            Dim fd As New FileDesc
            fd.BackupDate = Date.Now
            fd.BackupType = BackupTypes.DATA
            fd.Filename = date_file
            fd.FileType = FileTypes.BACKUP
            fd.LicenseID = clsRegister.GetLicenseID("hs4")
            fd.md5sum = MD5Gen(sDest)
            fd.FileSize = CInt(GetFileSize(sDest))
            ' remember to update the json occasionally

            Dim tmp As JsonSerializerSettings = New JsonSerializerSettings()
            tmp.DateFormatHandling = DateFormatHandling.MicrosoftDateFormat

            Dim text As String = JsonConvert.SerializeObject(fd, tmp)
            Try
                File.WriteAllText(sFile, text)
            Catch
            End Try

            ' backup to uploads
            If th_parms.local = False Then

                ' copy the two files to upload
                If gAutoCloudBackup And (gMyHomeSeerEnabled AndAlso myhs.MyHSConnection.SubscriptionReturn IsNot Nothing) Then
                    Try
                        File.Copy(sDest, (BackupFolder(True) & date_file).Replace("backups", "uploads"))
                        File.Copy(sFile, (BackupFolder(True) & date_file).Replace(".zip", ".json").Replace("backups", "uploads"))
                    Catch ex As Exception
                        WriteMon(ELogType.Error, "HomeSeer", "Error copying backup file to uploads folder: " & ex.Message)
                    End Try
                End If
            End If

            ' cleanup
            Try
                System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\ConfigBackup\Config.zip"))
                System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\ConfigBackup\scripts.zip"))
                System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\ConfigBackup\Data.zip"))
                System.IO.File.Delete(Global_Utils.FixPath(gExePath & "\ConfigBackup\html.zip"))
            Catch ex As Exception
            End Try
            backup_progress = 100

            gPauseSystem = False
            backup_status = "Completed OK"
            backup_is_running = False
            bwatch.Stop()
            Console.WriteLine("Backup ended, took " & bwatch.ElapsedMilliseconds.ToString & " MS")
            PruneBackups()
        Catch ex As Exception
            gPauseSystem = False
            WriteMon(ELogType.Error, "HomeSeer", "Executing backup: " & ex.Message)
            backup_status = "Failed with error: " & ex.Message
            backup_is_running = False
        End Try
        WriteMon(ELogType.Info, "HomeSeer", "Data backup has completed.")
    End Sub

End Class
