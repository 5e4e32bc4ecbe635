Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Scheduler

''' <summary>
''' Updates and backups of the core, in the program folder of the run (EngineHarness.RunFolder),
''' against the update server stand-in (stubs/UpdateServer) on loopback, which the setting
''' updatesserver names. What the stand-in serves is made here from the project's own files: the
''' package list names a package whose zip holds one of the user scripts (012_VBscripts) with its
''' install.txt.
''' </summary>
Public Class UpdatesBackupTests
    Implements IDisposable

    Private Shared ReadOnly ProgramFolder As String = EngineHarness.RunFolder
    Private Shared ReadOnly ScriptsSource As String = Path.Combine(PhoneFixture.RepoRoot, "012_VBscripts", "src")

    ' the program folder and settings file of the other tests, put back after each test
    Private ReadOnly mExePath As String = Global_Vars2.gExePath
    Private ReadOnly mSettings As CiniFile = Global_Vars2.gSettingsINI

    Public Sub New()
        Global_Vars2.gExePath = ProgramFolder
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        If Global_Vars2.gHSPI Is Nothing Then Global_Vars2.gHSPI = New clsHSPI
        For Each d As String In New String() {"Config", "Data", "scripts"}
            Directory.CreateDirectory(Path.Combine(ProgramFolder, d))
        Next
        ' the html folder as shipped, copied by cp: under MONO_IOMAP=all the test's own file calls would
        ' merge its folders whose names differ only in case (images/BravoBex, images/bravobex)
        If Not File.Exists(Path.Combine(ProgramFolder, "html", "devices.html")) Then Process.Start("cp", "-r """ & Path.Combine(PhoneFixture.RepoRoot, "017_Scheduler", "html") & """ """ & ProgramFolder & """").WaitForExit()
        ' a new program folder: no backup folder (none is shipped; the start-up makes it)
        If Directory.Exists(Path.Combine(ProgramFolder, "html", "backups")) Then Directory.Delete(Path.Combine(ProgramFolder, "html", "backups"), True)
        ' the settings file, opened as the start-up opens it, and the backup settings as the settings
        ' page leaves them (default folder, keep one backup)
        OpenSettings()
        BackupManager.Init()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Global_Vars2.gExePath = mExePath
        Global_Vars2.gSettingsINI = mSettings
    End Sub

    Private Shared Sub OpenSettings()
        Dim ini As New CiniFile
        ini.INIFile = Path.Combine(ProgramFolder, "Config", "settings.ini")
        Global_Vars2.gSettingsINI = ini
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Private Shared Function Backups() As List(Of String)
        Return New List(Of String)(Directory.GetFiles(Path.Combine(ProgramFolder, "html", "backups"), "*.zip"))
    End Function

    ''' <summary>The newest backup zip of the backup folder that is not one of these, or Nothing.</summary>
    Private Shared Function NewBackup(ByVal before As List(Of String)) As String
        Dim found As String = Nothing
        For Each f As String In Backups()
            If before.Contains(f) Then Continue For
            If found Is Nothing OrElse File.GetLastWriteTime(f) > File.GetLastWriteTime(found) Then found = f
        Next
        Return found
    End Function

    ''' <summary>Waits for the backup just started: True when it made a new zip, False when it ended without one.</summary>
    Private Shared Function BackupMade(ByVal before As List(Of String)) As Boolean
        EngineHarness.WaitFor(Function() (NewBackup(before) IsNot Nothing AndAlso Not BackupManager.backup_is_running) OrElse
                           BackupManager.backup_status.StartsWith("Cannot") OrElse BackupManager.backup_status.StartsWith("Failed"), 120)
        If NewBackup(before) Is Nothing OrElse BackupManager.backup_status <> "Completed OK" Then Return False
        ' the older backups beyond the number to keep (one) are pruned after it
        EngineHarness.WaitFor(Function() Backups().Count <= 1, 10)
        Return True
    End Function

    <Fact>
    Public Sub AScheduledBackupMakesAZipOfTheConfiguration()
        File.WriteAllText(Path.Combine(ProgramFolder, "Data", "backup_test.txt"), "data of the test")
        Dim at As New Date(2030, 1, 7, 3, 0, 0)   ' a Monday, 3:00
        Global_Vars.gAutoBackup = True
        Global_Vars.gAutoBackupDays = &H7F
        Global_Vars.gAutoBackupStartTime = at
        Global_Vars.gMyHomeSeerEnabled = True
        Global_Vars.gAutoCloudBackup = False
        ' a backup is named by the second it is made in; an earlier one of the same second would clash
        Threading.Thread.Sleep(1100)
        Dim before As List(Of String) = Backups()
        BackupManager.backup_status = "Ready"
        Try
            BackupManager.CheckTimeToBackup(at)
            Assert.True(BackupMade(before), "no backup was made: " & BackupManager.backup_status)
        Finally
            Global_Vars.gAutoBackup = False
            Global_Vars.gMyHomeSeerEnabled = False
        End Try

        Dim zip As String = NewBackup(before)
        Dim names As New List(Of String)
        Using z As New ICSharpCode.SharpZipLib.Zip.ZipFile(zip)
            For Each e As ICSharpCode.SharpZipLib.Zip.ZipEntry In z
                names.Add(e.Name)
            Next
        End Using
        Assert.Contains("Data.zip", names)
        Assert.Contains("Config.zip", names)
        Assert.Contains("scripts.zip", names)
        Assert.Contains("html.zip", names)
        ' the backup page lists it under its date
        Assert.Contains(BackupManager.GetRestoreList(File.GetLastWriteTime(zip)), Function(r) r.restore_file = Path.GetFileName(zip))
    End Sub

    <Fact>
    Public Sub AScheduledLocalBackupRunsWithoutTheCloudAccount()
        Dim at As New Date(2030, 1, 8, 3, 0, 0)   ' a Tuesday, 3:00
        Global_Vars.gAutoBackup = True
        Global_Vars.gAutoBackupDays = &H7F
        Global_Vars.gAutoBackupStartTime = at
        Global_Vars.gMyHomeSeerEnabled = False
        Global_Vars.gAutoCloudBackup = False
        Threading.Thread.Sleep(1100)
        Dim before As List(Of String) = Backups()
        BackupManager.backup_status = "Ready"
        Try
            BackupManager.CheckTimeToBackup(at)
            Assert.True(BackupMade(before), "no backup was made: " & BackupManager.backup_status)
        Finally
            Global_Vars.gAutoBackup = False
        End Try
    End Sub

    <Fact>
    Public Sub ARestoreBringsAChangedSettingBack()
        SaveConfigSetting("", "Settings", "gBackupTestSetting", "as backed up")
        Threading.Thread.Sleep(1100)
        Dim before As List(Of String) = Backups()
        BackupManager.backup_status = "Ready"
        Assert.Equal("", BackupManager.BackupConfigStart(True))
        Assert.True(BackupMade(before), "no backup was made: " & BackupManager.backup_status)
        Dim zip As String = NewBackup(before)

        Threading.Thread.Sleep(1100)
        SaveConfigSetting("", "Settings", "gBackupTestSetting", "changed")
        Assert.Equal("changed", GetConfigSetting("", "Settings", "gBackupTestSetting", ""))

        ' the restore of the backup page: prepared now, put in place when the program starts again
        BackupManager.RestorePrep(Path.GetFileName(zip))
        Assert.True(EngineHarness.WaitFor(Function() BackupManager.restore_prep_progress = 100, 60), "the restore was not prepared: " & BackupManager.restore_error)
        Assert.Equal("", BackupManager.restore_error)
        Threading.Thread.Sleep(1100)
        ' the next start: the restore is put in place before the settings file is opened
        BackupManager.ApplyRestore()
        OpenSettings()

        Assert.Equal("as backed up", GetConfigSetting("", "Settings", "gBackupTestSetting", ""))
        Assert.False(Directory.Exists(Path.Combine(ProgramFolder, "RestoreConfig")))
    End Sub

    <Fact>
    Public Sub TheUpdatePageListsTheServersPackagesAndInstallsOne()
        Dim port As Integer = FreePort()
        Dim root As String = Path.Combine(Path.GetTempPath(), "updateserver_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "updates4"))
        Directory.CreateDirectory(Path.Combine(root, "packages"))
        ' the package, zipped with the program's zip helper: a user script of the project and its
        ' install.txt (copy it into scripts\)
        Dim content As String = Path.Combine(root, "package")
        Directory.CreateDirectory(content)
        File.Copy(Path.Combine(ScriptsSource, "HouseStatus.vb"), Path.Combine(content, "HouseStatus.vb"))
        File.WriteAllText(Path.Combine(content, "install.txt"), "HouseStatus.vb,.\scripts,0" & vbCrLf)
        Zip.ZipFile(content, Path.Combine(root, "packages", "housestatus.zip"))
        File.WriteAllText(Path.Combine(root, "updates4", "updaterv2.json"),
            "{""Version"":""4.0.0.0"",""Packages"":[{""PackageName"":""House status script"",""EXEFile"":""HouseStatus.vb"",""ID"":""housestatus"",""Version"":""1.0.0.0"",""UC"":63," &
            """ZipFile"":""http://127.0.0.1:" & port.ToString & "/packages/housestatus.zip"",""Author"":""the project"",""ShortDescription"":""A user script of the project""}]}")
        Dim installed As String = Path.Combine(ProgramFolder, "scripts", "HouseStatus.vb")
        If File.Exists(installed) Then File.Delete(installed)
        SaveConfigSetting("", "Settings", "updatesserver", "http://127.0.0.1:" & port.ToString)

        Using server As New UpdateServer.UpdateServer(root, port)
            server.Start()
            Try
                ' the update page's "check for updates" (as its sync button leaves it: due now) and its package list
                Global_UtilsHS4.functions.last_updater_download_time = DateTime.Now.Subtract(New TimeSpan(1, 0, 0))
                Assert.True(Global_UtilsHS4.functions.download_updates())
                Dim listed As List(Of UpdaterV2.clsUpdaterItem) = Global_UtilsHS4.functions.updater_get_packages(False, False)
                Assert.Contains(listed, Function(p) p.ID = "housestatus" AndAlso p.PackageName = "House status script")

                ' the page's install button: the script is in scripts\, the package's record beside the exe, the log tells it
                Global_Vars.gLogEnabled = True
                Dim mark As Integer = ScriptFixture.LogMark()
                Assert.Equal("", UpdaterV2.DownloadAndInstall("housestatus", "1.0.0.0"))
                Assert.Equal(File.ReadAllText(Path.Combine(ScriptsSource, "HouseStatus.vb")), File.ReadAllText(installed))
                Assert.Contains("""ID"":""housestatus""", File.ReadAllText(Path.Combine(ProgramFolder, "HouseStatus.vb.json")))
                Assert.Contains("Plugin House status script installed successfully.", ScriptFixture.LogSince(mark))
                Assert.Contains(server.Requests, Function(r) r.StartsWith("GET /updates4/updaterv2.json"))
                Assert.Contains("GET /packages/housestatus.zip", server.Requests)
            Finally
                SaveConfigSetting("", "Settings", "updatesserver", "")
                Directory.Delete(root, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ADownloadIsDoneOnlyWhenTheServerGaveTheFile()
        ' the download with progress (as the restore takes a backup file): a file the server has, and one it has not (404)
        Dim port As Integer = FreePort()
        Dim root As String = Path.Combine(Path.GetTempPath(), "downloadserver_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(root, "packages"))
        File.WriteAllText(Path.Combine(root, "packages", "here.zip"), "a package")
        Using server As New UpdateServer.UpdateServer(root, port)
            server.Start()
            Try
                For Each name As String In {"here.zip", "gone.zip"}
                    Dim dl As New WebDownloadFileWithProgress
                    dl.DownloadData("http://127.0.0.1:" & port.ToString & "/packages/" & name, "", "", Path.Combine(root, "got_" & name))
                    Assert.True(EngineHarness.WaitFor(Function() Not dl.busy, 30), "the download of " & name & " did not end")
                    Assert.True(EngineHarness.WaitFor(Function() dl.done, 2) = (name = "here.zip"), name & " done: " & dl.done.ToString)
                Next
            Finally
                Directory.Delete(root, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AZippedFolderKeepsTheNamesThatRepeatItsOwnPath()
        ' a folder that keeps copies of files under their full path, as a backup of the folder itself does
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zipnames_" & Guid.NewGuid.ToString("N"))
        Dim rel As String = folder.Substring(Path.GetPathRoot(folder).Length)
        Directory.CreateDirectory(Path.Combine(folder, "copy", rel))
        File.WriteAllText(Path.Combine(folder, "copy", rel, "a.txt"), "a")
        Try
            Zip.ZipFile(folder, folder & ".zip")
            Using z As New ICSharpCode.SharpZipLib.Zip.ZipFile(folder & ".zip")
                Assert.Equal(Path.Combine("copy", rel, "a.txt").Replace("\"c, "/"c), z(0).Name.Replace("\"c, "/"c))
            End Using
        Finally
            Directory.Delete(folder, True)
            File.Delete(folder & ".zip")
        End Try
    End Sub

End Class
