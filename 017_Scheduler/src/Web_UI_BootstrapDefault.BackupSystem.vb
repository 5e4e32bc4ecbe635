' Handles the form posts for the backup and restore page, the script editor and system actions.
' Each handler parses the posted query string, branches on its "action" value and answers only by
' adding entries to pageCommands (popups, navigation, refresh) and divToUpdate (HTML for named
' page elements). Backup and restore work runs in BackupManager, and this code reads its shared
' flags and progress values on each progress poll. The class's last_restore_status and
' last_backup_status values remember what was last sent, so unchanged status text is not pushed
' again. Settings changes go both to Global_Vars and to SettingsManager.setVar.
Imports System.Collections.Specialized
Imports System.IO
Imports Scheduler.PageBuilderAndMenu.clsPageBuilderNew
Imports Scheduler.clsDeviceEntry
Imports System.Web
Imports HomeSeer.PluginSdk

Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' An upload post (uploadfile=true) is handled before any action, so an action sent with an
    ''' upload is ignored.
    ''' </summary>
    Private Sub BackupPost(ByRef state As StateObject, querystring As String)

        Dim parts As NameValueCollection = Nothing

        ' Keys that were not posted come back as Nothing. VB string comparison treats Nothing like
        ' "", so the later checks such as file <> "" are False for a missing key.
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        If Not parts("uploadfile") Is Nothing AndAlso parts("uploadfile") = "true" Then

            Dim temp_file As String = parts("upload_config_Temp_File")
            ' Path.GetFileName drops any folder part of the posted name, so the temp file is
            ' always looked for directly under gExePath\temp; for example "..\..\a.zip" becomes
            ' "a.zip".
            temp_file = Global_Utils.FixPath(Global_Vars2.gExePath & "\temp\" & IO.Path.GetFileName(temp_file))
            Dim original As String = parts("upload_config_Original_File")
            ' The upload is stored in html\backups under the client's original file name, stripped
            ' of folders the same way.
            Dim destination As String = Global_Utils.FixPath(Global_Vars2.gExePath & "\html\backups\" & IO.Path.GetFileName(original))

            Try
                ' The two-argument File.Copy will not overwrite, so an existing file of the same
                ' name is deleted first. If that delete fails, the error is swallowed and the Copy
                ' below throws, which the outer Catch reports as a restore error.
                If File.Exists(destination) Then
                    Try
                        File.Delete(destination)
                    Catch ex As Exception

                    End Try

                End If
                File.Copy(temp_file, destination)
                ' After the copy, the upload is recorded and the selected restore date is set to
                ' the current time. upload_file_complete is raised last, so the next
                ' update_backup_progress poll re-renders the file list only once the file is in
                ' place.
                BackupManager.CreateUploadfileJson(IO.Path.GetFileName(destination))
                Global_UtilsHS4.functions.restore_date_selected = Date.Now.ToString
                BackupManager.upload_file_complete = True
            Catch ex As Exception
                pageCommands.Add("popwarningmessage", "Restore error with uploaded file: " & ex.Message)
            End Try

        Else
            Select Case action
                Case "enable_edit"
                    Try
                        pageCommands.Add("newpage", "backup.html?edit=true")
                    Catch ex As Exception

                    End Try


                Case "reset_save_location"
                    ' PAGE_NAME is the same marker that save_schedule stores when no custom backup
                    ' folder is used. This only changes the in-memory value and does not call
                    ' setVar.
                    Global_Vars.gAutoBackupFolder = PAGE_NAME
                    pageCommands.Add("refresh", "True")


                ' The page calls this repeatedly while work runs. Each call sends the backup bar
                ' and only the status lines that changed.
                Case "update_backup_progress"

                    Try
                        If BackupManager.upload_file_complete Then
                            ' The flag is cleared before the list is rendered, so one upload
                            ' causes only one refresh of the list.
                            BackupManager.upload_file_complete = False
                            Dim file_list As String = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Global_Vars2.gExePath & "\html\includes\restore_list.html")), "")

                            divToUpdate.Add("file_list", file_list)

                        End If

                        ' A non-zero restore_prep_progress means extraction is under way. While it
                        ' is, the file list panels show the status text instead of file lists.
                        If BackupManager.restore_prep_progress > 0 Then
                            Dim progress_status As String = "Restore Prep Status: Extracting files " & BackupManager.restore_prep_progress.ToString & "%"
                            ' An error message replaces the percentage text, so the user sees the
                            ' failure rather than a stalled percent.
                            If BackupManager.restore_error <> "" Then
                                progress_status = BackupManager.restore_error
                            End If

                            If progress_status <> last_restore_status Then
                                last_restore_status = progress_status
                                divToUpdate.Add("restore_status", progress_status)
                            End If


                            divToUpdate.Add("download-status", "")
                            divToUpdate.Add("file_list", progress_status)
                            divToUpdate.Add("file_list_cloud", progress_status)

                            ' At 100 the counter goes back to 0, so the done or error popup is
                            ' raised on one poll only, and later polls skip this block.
                            If BackupManager.restore_prep_progress = 100 Then
                                BackupManager.restore_prep_progress = 0
                                If BackupManager.restore_error = "" Then
                                    divToUpdate.Add("restore_status", "Restore Prep Status: Done, restart system to complete")
                                    pageCommands.Add("popmessage", "Restore is ready and will be applied when the system is restarted.")
                                Else
                                    pageCommands.Add("popwarningmessage", "An error occured while preping for the restore: " & BackupManager.restore_error)
                                End If
                            End If
                        End If

                        ' The bar is rebuilt on every poll from backup_progress. For example, 40
                        ' gives width 40% and aria-valuenow 40.
                        divToUpdate.Add("backup_progress_bar", "<div class='progress-bar' role='progressbar' style='width: " & Global_UtilsHS4.functions.backup_progress.ToString & "%;' aria-valuenow='" & Global_UtilsHS4.functions.backup_progress.ToString & "' aria-valuemin='0' aria-valuemax='100'></div>")

                        If BackupManager.backup_status <> last_backup_status Then
                            last_backup_status = BackupManager.backup_status
                            divToUpdate.Add("status", BackupManager.backup_status)
                            divToUpdate.Add("backup_status", "Backup Status: " & BackupManager.backup_status)
                        End If

                        ' The MyHS upload status is compared against the same last_backup_status
                        ' field as the local backup status. It writes only backup_status, not the
                        ' "status" element.
                        If Global_Vars2.myhs IsNot Nothing AndAlso Global_Vars2.myhs.MyHSConnection IsNot Nothing AndAlso Global_Vars2.myhs.MyHSConnection.BackupUploadStatus <> "" Then
                            Dim backup_upload_status As String = "Backup Status: " & Global_Vars2.myhs.MyHSConnection.BackupUploadStatus
                            If backup_upload_status <> last_backup_status Then
                                last_backup_status = backup_upload_status
                                divToUpdate.Add("backup_status", backup_upload_status)
                            End If
                        End If


                        ' While a cloud download is busy and not done, both a download bar and
                        ' restore text are sent. Once done is set, the else branch runs instead.
                        If BackupManager.DownloadProcess IsNot Nothing AndAlso BackupManager.DownloadProcess.busy AndAlso Not BackupManager.DownloadProcess.done Then
                            divToUpdate.Add("download-status", "<div id='download_progress_bar' class='progress md-progress'><div class='progress-bar' role='progressbar' style='width: " & BackupManager.DownloadProcess.percent.ToString & "%;' aria-valuenow='" & BackupManager.DownloadProcess.percent.ToString & "' aria-valuemin='0' aria-valuemax='100'></div></div>")
                            divToUpdate.Add("file_list_cloud", "Preparing restore: Downloading from cloud...")
                            Dim progress_status As String = "Restore Prep Status: Downloading file " & BackupManager.DownloadProcess.percent.ToString & "%"
                            If progress_status <> last_restore_status Then
                                last_restore_status = progress_status
                                divToUpdate.Add("restore_status", progress_status)
                            End If

                        ElseIf BackupManager.DownloadProcess IsNot Nothing AndAlso BackupManager.DownloadProcess.done Then
                            Dim progress_status As String = "Restore Prep Status: File downloaded"
                            If progress_status <> last_restore_status Then
                                last_restore_status = progress_status
                                divToUpdate.Add("restore_status", progress_status)
                            End If
                            ' The link points to the fetched file under backups. Clearing done
                            ' afterwards means the link and "File downloaded" are sent on one poll
                            ' only.
                            divToUpdate.Add("download-link", "<a href='backups/" & BackupManager.restore_File & "'>Download</a>")
                            BackupManager.DownloadProcess.done = False
                        End If

                        ' Any restore error is also written to restore_status on every poll until
                        ' BackupManager clears it.
                        If BackupManager.restore_error <> "" Then
                            divToUpdate.Add("restore_status", "Restore Prep Status: " & BackupManager.restore_error)
                        End If


                    Catch ex As Exception
                        ' Failures here only go to the console. The poll still returns whatever
                        ' entries were added before the exception.
                        Console.WriteLine("Error in update_backup_progress: " & ex.Message)
                    End Try


                Case "backup"

                    Dim back_res As String = ""

                    ' An empty string from BackupConfigStart means the backup started. Any other
                    ' text is shown as the error.
                    back_res = BackupManager.BackupConfigStart(True)

                    If back_res <> "" Then
                        pageCommands.Add("popwarningmessage", "Backup error: " & back_res)
                    End If

                Case "backup_progress_close"
                    pageCommands.Add("refresh", "True")

                Case "restore_dialog_open"
                    ' The available restore dates are gathered when the dialog opens, and both the
                    ' list and the download area are cleared for a new choice.
                    BackupManager.available_restore_dates()
                    divToUpdate.Add("file_list", "")
                    divToUpdate.Add("download-status", "")

                Case "restore_cloud"

                    Try

                        ' Exit Sub and the Exit Select below end the request the same way, because
                        ' no code follows the Select block.
                        If Not Global_Vars.gMyHomeSeerEnabled Then
                            pageCommands.Add("popwarningmessage", "MyHS needs to be enabled to perform cloud backup/restore.")
                            Exit Sub
                        End If
                        ' A cloud download still in progress blocks a second cloud restore. The
                        ' local "restore" action makes no such check.
                        If BackupManager.DownloadProcess IsNot Nothing AndAlso BackupManager.DownloadProcess.busy Then
                            pageCommands.Add("popwarningmessage", "A restore is currently running.")
                            Exit Select
                        End If

                        Dim file As String = parts("restore_file")

                        ' A missing or empty restore_file gives the "not found" popup rather than
                        ' calling RestorePrepCloud.
                        If file <> "" Then
                            BackupManager.RestorePrepCloud(file)
                            divToUpdate.Add("file_list_cloud", "Preparing restore: Finding backup file...")
                        Else
                            pageCommands.Add("popwarningmessage", "Restore file not found.")
                        End If


                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Restore error: " & ex.Message)
                    End Try

                Case "restore"

                    Try

                        Dim file As String = parts("restore_file")

                        If file <> "" Then
                            BackupManager.RestorePrep(file)
                        Else
                            pageCommands.Add("popwarningmessage", "Restore file not found.")
                        End If

                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Restore error: " & ex.Message)
                    End Try

                Case "restore_date"

                    Try
                        ' The chosen date is stored globally before restore_list.html is read and
                        ' rendered through TemplateFile. The rendered HTML then replaces the
                        ' file_list element.
                        Global_UtilsHS4.functions.restore_date_selected = parts("date")
                        Dim file_list As String = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Global_Vars2.gExePath & "\html\includes\restore_list.html")), "")

                        divToUpdate.Add("file_list", file_list)
                    Catch ex As Exception
                        ' Template or read errors are only logged through WriteMon. The user sees
                        ' no popup and the list is left unchanged.
                        Global_Utils.WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to read restore file list: " & ex.Message)
                    End Try

                Case "cloud_restore_date"

                    Try
                        ' This is the cloud counterpart of restore_date. It renders
                        ' cloud_restore_list.html into file_list_cloud.
                        Global_UtilsHS4.functions.restore_date_selected = parts("date")

                        Dim file_list As String = Global_Vars.gWebServer.TemplateFile(state, File.ReadAllText(Global_Utils.FixPath(Global_Vars2.gExePath & "\html\includes\cloud_restore_list.html")), "")

                        divToUpdate.Add("file_list_cloud", file_list)
                    Catch ex As Exception
                        Global_Utils.WriteMon(Logging.ELogType.Error, "HomeSeer", "Unable to read restore file list: " & ex.Message)
                    End Try


                Case "save_schedule"
                    Try
                        ' Convert.ToInt32 returns 0 for a missing value and throws on non-numeric
                        ' text. A throw here ends the save before anything is stored.
                        Global_Vars.gAutoBackupMaxToKeep = Convert.ToInt32(parts("backup_max_count"))

                        ' If backup_folder is not posted, this is Nothing and the ToLower below
                        ' throws. By then gAutoBackupMaxToKeep has already changed in memory but
                        ' has not been persisted.
                        Global_Vars.gAutoBackupFolder = parts("backup_folder")

                        ' Any folder other than the PAGE_NAME marker must already exist. Otherwise
                        ' it is blanked, and the next line turns it back into the marker.
                        If Not Global_Vars.gAutoBackupFolder.ToLower = PAGE_NAME Then
                            If Not Directory.Exists(Global_Utils.FixPath(Global_Vars.gAutoBackupFolder)) Then
                                pageCommands.Add("popmessage", "Selected backup location does not exist, using the default")
                                Global_Vars.gAutoBackupFolder = ""
                            End If
                        End If

                        If Global_Vars.gAutoBackupFolder = "" Then Global_Vars.gAutoBackupFolder = PAGE_NAME

                        ' Trailing separators are removed after the existence check, so
                        ' "D:\Backups\" is saved as "D:\Backups".
                        If Global_Vars.gAutoBackupFolder.EndsWith("\") Or Global_Vars.gAutoBackupFolder.EndsWith("/") Then
                            Global_Vars.gAutoBackupFolder = Global_Vars.gAutoBackupFolder.TrimEnd("\"c, "/"c)
                        End If


                        ' Checkboxes post "on" only when ticked, so a missing key turns auto
                        ' backup off.
                        Global_Vars.gAutoBackup = False
                        If parts("AutoBackup") = "on" Then
                            Global_Vars.gAutoBackup = True
                        End If

                        If Global_Vars.gAutoBackup Then
                            ' The start time and days change only when auto backup is on and a
                            ' time was posted; otherwise the stored values stay. CDate throws on
                            ' unreadable text, and the Catch then skips all the setVar calls that
                            ' follow.
                            If Not Global_Utils.StringIsNullOrEmpty(parts("start_time")) Then
                                Global_Vars.gAutoBackupStartTime = CDate(parts("start_time"))
                                ' The days are built as a bit mask from zero. For example, Monday
                                ' and Wednesday ticked gives BACKUP_DAY_MON Or BACKUP_DAY_WED, and
                                ' no days ticked stores 0.
                                Global_Vars.gAutoBackupDays = 0
                                If parts("DayMon") = "on" Then Global_Vars.gAutoBackupDays = Global_Vars.gAutoBackupDays Or Global_Vars.BACK_DAYS.BACKUP_DAY_MON
                                If parts("DayTue") = "on" Then Global_Vars.gAutoBackupDays = Global_Vars.gAutoBackupDays Or Global_Vars.BACK_DAYS.BACKUP_DAY_TUE
                                If parts("DayWed") = "on" Then Global_Vars.gAutoBackupDays = Global_Vars.gAutoBackupDays Or Global_Vars.BACK_DAYS.BACKUP_DAY_WED
                                If parts("DayThu") = "on" Then Global_Vars.gAutoBackupDays = Global_Vars.gAutoBackupDays Or Global_Vars.BACK_DAYS.BACKUP_DAY_THU
                                If parts("DayFri") = "on" Then Global_Vars.gAutoBackupDays = Global_Vars.gAutoBackupDays Or Global_Vars.BACK_DAYS.BACKUP_DAY_FRI
                                If parts("DaySat") = "on" Then Global_Vars.gAutoBackupDays = Global_Vars.gAutoBackupDays Or Global_Vars.BACK_DAYS.BACKUP_DAY_SAT
                                If parts("DaySun") = "on" Then Global_Vars.gAutoBackupDays = Global_Vars.gAutoBackupDays Or Global_Vars.BACK_DAYS.BACKUP_DAY_SUN

                                SettingsManager.setVar("Settings", "gAutoBackupStartTime", Global_Vars.gAutoBackupStartTime)
                                SettingsManager.setVar("Settings", "gAutoBackupDays", Global_Vars.gAutoBackupDays)
                            End If
                        End If

                        ' These three are saved whether or not auto backup is enabled.
                        SettingsManager.setVar("Settings", "gAutoBackupMaxToKeep", Global_Vars.gAutoBackupMaxToKeep)
                        SettingsManager.setVar("Settings", "gAutoBackupFolder", Global_Vars.gAutoBackupFolder)
                        SettingsManager.setVar("Settings", "gAutoBackup", Global_Vars.gAutoBackup)

                        Global_Vars.gAutoCloudBackup = False
                        If parts("AutoCloudBackup") = "on" Then
                            Global_Vars.gAutoCloudBackup = True
                        End If
                        SettingsManager.setVar("Settings", "gAutoCloudBackup", Global_Vars.gAutoCloudBackup)

                        pageCommands.Add("popsuccessmessage", "Settings saved.")
                        ' Reloading plain backup.html drops edit=true, so the page leaves edit
                        ' mode after saving.
                        pageCommands.Add("newpage", "backup.html")

                    Catch ex As Exception
                        Global_Utils.WriteMon(Logging.ELogType.Error, "HomeSeer", "Error saving schedule: " & ex.Message)
                    End Try

                ' Each toggle below sets one flag, persists it at once and refreshes the page.
                Case "enable_auto_backup"
                    Global_Vars.gAutoBackup = True
                    SettingsManager.setVar("Settings", "gAutoBackup", Global_Vars.gAutoBackup)
                    pageCommands.Add("refresh", "True")

                Case "disable_auto_backup"
                    Global_Vars.gAutoBackup = False
                    SettingsManager.setVar("Settings", "gAutoBackup", Global_Vars.gAutoBackup)
                    pageCommands.Add("refresh", "True")

                Case "enable_auto_cloud_backup"
                    Global_Vars.gAutoCloudBackup = True
                    SettingsManager.setVar("Settings", "gAutoCloudBackup", Global_Vars.gAutoCloudBackup)
                    pageCommands.Add("refresh", "True")

                Case "disable_auto_cloud_backup"
                    Global_Vars.gAutoCloudBackup = False
                    SettingsManager.setVar("Settings", "gAutoCloudBackup", Global_Vars.gAutoCloudBackup)
                    pageCommands.Add("refresh", "True")

            End Select
        End If


    End Sub

    ''' <summary>
    ''' Writes posted script text to a file that must resolve inside the scripts folder.
    ''' </summary>
    Private Sub EditScriptPost(ByRef state As StateObject, querystring As String)

        Dim parts As NameValueCollection = Nothing

        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        Select Case action

            Case "save_script"

                Dim script_text As String = parts("script_text")
                ' Empty text is ignored, so this action cannot blank a script.
                If Not Global_Utils.StringIsNullOrEmpty(script_text) Then
                    Dim file As String = parts("file")
                    ' Names ending in "vben" are never written.
                    If file.ToLower.EndsWith("vben") Then Exit Sub
                    ' A bare name is placed in the scripts folder. A name with any separator is
                    ' kept as given and must still pass the containment check below.
                    If Not file.Contains("\") And Not file.Contains("/") Then
                        file = Global_Utils.FixPath(Global_Vars2.gExePath & "\scripts\" & file)
                    End If

                    ' The check uses fully resolved paths, so a name such as "..\x.vb" that climbs
                    ' out of the scripts folder is rejected silently with no message.
                    If Not IsInsideFolder(file, Global_Utils.FixPath(Global_Vars2.gExePath & "\scripts")) Then Exit Sub

                    IO.File.WriteAllText(file, script_text)
                    pageCommands.Add("refresh", "True")

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Both paths go through GetFullPath, which resolves ".." segments. The folder gets one
    ''' trailing separator, so for C:\hs\scripts the base is "C:\hs\scripts\". That means
    ''' C:\hs\scripts2\a.vb and the folder itself do not match, while C:\HS\Scripts\a.vb does, since
    ''' the comparison ignores case.
    ''' </summary>
    Private Shared Function IsInsideFolder(path As String, folder As String) As Boolean
        Dim base As String = IO.Path.GetFullPath(folder).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
        Return IO.Path.GetFullPath(path).StartsWith(base, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub SystemPost(ByRef state As StateObject, querystring As String)

        Dim parts As NameValueCollection = Nothing

        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        Select Case action

            Case "shutdown_hs"
                ' Only the global shutdown flag is set here; no page command is sent back.
                Global_Vars2.gStartShutdown = True

            Case "restart_system"
                ' The browser is sent to a 90-second countdown page that then goes to
                ' devices.html. Nothing in this method starts the restart itself.
                pageCommands.Add("newpage", "countdown.html?timeout=90&hidesearch=true&targeturl=devices.html&restart_only=true")


            ' Unknown or missing actions are ignored.
            Case Else
                Exit Sub

        End Select


    End Sub


End Class
