Imports System.IO
Imports Xunit
Imports Scheduler

''' <summary>
''' The update page (shop.html), the backup page (backup.html) and its list of backups
''' (includes/restore_list.html), the log, timers/counters and energy pages and the file browser, rendered and posted to through the core's own page code
''' (Web_UI_BootstrapDefault.GetPage and postBackProc) in a program folder of their own, with an
''' admin user of the core's user list.
''' </summary>
<Collection("Run alone")>
Public Class WebTemplatesTests
    Inherits PagesFolder

    Private ReadOnly keepBackupFolder As String = Global_Vars.gAutoBackupFolder
    Private ReadOnly keepDownloadTime As Date = Global_UtilsHS4.functions.last_updater_download_time

    Public Sub New()
        MyBase.New("pagestest", Path.Combine("html", "backups"))
        Global_Vars.gAutoBackupFolder = "default"
    End Sub

    Public Overrides Sub Dispose()
        Global_Vars.gWebServer = keepWebServer
        Global_Vars.gAutoBackupFolder = keepBackupFolder
        Global_UtilsHS4.functions.last_updater_download_time = keepDownloadTime
        MyBase.Dispose()
    End Sub

    Private Shared Sub Rendered(ByVal body As String, ByVal title As String)
        Assert.Contains("<title>" & title & "</title>", body)
        For Each fault As String In {"Template parse error", "Problem parsing", "Error processing", "{{"}
            Assert.False(body.Contains(fault), body)
        Next
    End Sub

    <Fact>
    Public Sub TheUpdatePageListsThePackagesAndItsButtonsPost()
        ' the package list as a download leaves it (read within the last 10 minutes: no new download)
        Global_UtilsHS4.functions.last_updater_download_time = DateTime.Now
        Dim pkg As New UpdaterV2.clsUpdaterItem With {.PackageName = "Porch light script", .ID = "porchscript", .Version = "1.2.0.0", .UC = 63,
                                                     .Author = "the project", .ShortDescription = "Turns the porch light on at dusk"}
        UpdaterV2.UpdaterPackages.Packages.Add(pkg)
        Try
            Dim body As String = page.GetPage(State("shop.html"), "")
            Rendered(body, "Updates")
            Assert.Contains("Porch light script", body)
            Assert.Contains("Turns the porch light on at dusk", body)
            Assert.Contains("data-plugid=""porchscript"" data-version=""1.2.0.0""", body)
            Assert.Contains("action: 'plug_install'", body)
            Assert.DoesNotContain("could not be reached", body)

            ' the "Check for updates" button: the next page view downloads the list again
            Dim answer As String = page.postBackProc(State("shop.html"), "action=sync_packages")
            Assert.Contains("refresh", answer.ToLower)
            Assert.True(DateTime.Now.Subtract(Global_UtilsHS4.functions.last_updater_download_time).TotalMinutes > 10)
        Finally
            UpdaterV2.UpdaterPackages.Packages.Remove(pkg)
        End Try
    End Sub

    <Fact>
    Public Sub TheBackupPageShowsItsFormsAndListsTheBackupsOfADay()
        ' a backup of the backup folder as the backup leaves it: the zip and its description
        Dim backups As String = Path.Combine(Folder, "html", "backups")
        Dim taken As New DateTime(2026, 3, 14, 9, 30, 0)
        File.WriteAllText(Path.Combine(backups, "backup_20260314.zip"), "zip")
        File.WriteAllText(Path.Combine(backups, "backup_20260314.json"), "{""Filename"":""backup_20260314.zip"",""BackupDate"":""2026-03-14T09:30:00""}")

        Dim body As String = page.GetPage(State("backup.html"), "")
        Rendered(body, "Backup and Restore")
        Assert.Contains("<input type=""hidden"" name=""action"" value=""save_schedule"">", body)
        Assert.Contains("id=""file_list""", body)
        Assert.Contains("action: 'backup'", body)

        ' the restore list of that day, as the page's "List" button gets it
        Dim answer As String = page.postBackProc(State("backup.html"), "action=restore_date&date=2026-03-14")
        Assert.Contains("file_list", answer)
        Assert.Contains("backup_20260314.zip", answer)
        Assert.Contains(taken.ToString("t"), answer)
        Assert.Contains("restore_file", answer)
        Dim none As String = page.postBackProc(State("backup.html"), "action=restore_date&date=2026-03-15")
        Assert.Contains("No backups on this day.", none)
        Assert.DoesNotContain("backup_20260314.zip", none)
    End Sub

    <Fact>
    Public Sub TheLogTimersCountersEnergyAndFilePagesOpen()
        Dim log As String = page.GetPage(State("log.html"), "")
        Rendered(log, "Log")
        Dim timers As String = page.GetPage(State("timerscounters.html"), "")
        Rendered(timers, "Timers and Counters")
        Dim energy As String = page.GetPage(State("energy.html"), "")
        Rendered(energy, "Energy")
        ' the file browser of the setup pages lists a folder of the program
        Dim files As New filesPageBuilder("files test")
        Dim list As String = files.postBackProc(State("files"), "dir=" & Uri.EscapeDataString(Folder & "/html/") & "&ext=*.html")
        Assert.Contains(">log.html</a>", list)
        Assert.Contains(">includes</a>", list)
    End Sub

    <Fact>
    Public Sub TheDownloadLinkOfTheRestoreListSendsTheBackup()
        File.WriteAllText(Path.Combine(Folder, "html", "backups", "backup_20260316.zip"), "zip")
        ' the file is sent on the request's connection, and no page is built
        Assert.Equal("", page.GetPage(State("backup.html"), "action=downloadfile&file=backup_20260316.zip"))
    End Sub

    <Fact>
    Public Sub TheEnergyPageSavesAGraphWithNoLayersPicked()
        Dim keepDB As AlvoTra.EnergyDatabase = Global_Vars2.HSDBEnergy
        Dim db As New AlvoTra.EnergyDatabase
        Assert.True(db.CreateEnergyDB(Path.Combine(Folder, "Data", "Energy.hsd")))
        db.AlterEnergyDB()
        Global_Vars2.HSDBEnergy = db
        Try
            Dim energy As New WebUIEnergyPageBuilder("energy links test")
            energy.Graph = New HomeSeerAPI.EnergyAPIModule.EnergyGraph With {.Name = "Porch"}
            ' a new graph saved without a touch of the layer list (oSaveGraph)
            energy.SaveGraph(energy.Graph)
            energy.SaveGraphLinks(Nothing)
            energy.SaveGraphLinks("3,4")
            Assert.True(db.GetGraph(energy.Graph.ID).MultiLayered)
            ' every layer unticked
            energy.SaveGraphLinks("")
            Assert.False(db.GetGraph(energy.Graph.ID).MultiLayered)
        Finally
            Global_Vars2.HSDBEnergy = keepDB
        End Try
    End Sub

    <Fact>
    Public Sub AnEnergyLayerSpreadsARecordOverItsHoursAndANewGraphListsEachDeviceOnce()
        Dim keepDB As AlvoTra.EnergyDatabase = Global_Vars2.HSDBEnergy
        Dim db As New AlvoTra.EnergyDatabase
        Assert.True(db.CreateEnergyDB(Path.Combine(Folder, "Data", "Energy.hsd")))
        db.AlterEnergyDB()
        Global_Vars2.HSDBEnergy = db
        ' the database's size as the settings give it by default (0 turns it off)
        Dim keepSize As Integer = Global_Vars.gEnergySizeMB
        Global_Vars.gEnergySizeMB = 50
        Try
            Dim meter As New EnergyMod.Energy With {.dvRef = EngineHarness.AddDevice("Meter").HSRef, .Name = "Meter"}
            Assert.True(db.AddUpdateEnergy(meter))
            Dim heater As New EnergyMod.Energy With {.dvRef = EngineHarness.AddDevice("Heater").HSRef, .Name = "Heater"}
            Assert.True(db.AddUpdateEnergy(heater))
            ' 2 kWh over the two hours from 08:00
            Dim start As New DateTime(2026, 5, 15, 8, 0, 0)
            Assert.True(meter.AddData(New HomeSeerAPI.EnergyAPIModule.EnergyData(HomeSeerAPI.EnergyAPIModule.enumEnergyDirection.Consumed) With {
                                      .Amount = 2, .Amount_Start = start, .Amount_End = start.AddHours(2), .Duration = 7200}))
            Dim energy As New WebUIEnergyPageBuilder("energy layer test")
            For Each kind As WebUIEnergyPageBuilder.eGraphType In {WebUIEnergyPageBuilder.eGraphType.Bar, WebUIEnergyPageBuilder.eGraphType.Pie}
                Dim layer As New HomeSeerAPI.EnergyAPIModule.EnergyGraphData With {.Name = "Usage", .Type = kind, .dvRefs = meter.dvRef.ToString, .AdditionalParameters = "0,0,0,0,0",
                    .Interval = HomeSeerAPI.EnergyAPIModule.eGraphInterval.Hour, .StartDate = start.Date, .EndDate = start.Date}
                Dim pane As New ZedGraph.GraphPane
                energy.GeneratePaneLayer(layer, pane)
                Dim amounts As New List(Of Double)
                For Each c As ZedGraph.CurveItem In pane.CurveList
                    If TypeOf c Is ZedGraph.PieItem Then amounts.Add(CType(c, ZedGraph.PieItem).Value) Else amounts.AddRange(Enumerable.Range(0, c.Points.Count).Select(Function(i) c.Points(i).Y))
                Next
                Assert.Equal(2.0, amounts.Sum(), 3)
                Assert.Equal(2, amounts.Where(Function(a) a > 0).Count())
            Next

            ' the device list of a new graph built twice (a tab switched), then the graph saved
            energy.Graph = New HomeSeerAPI.EnergyAPIModule.EnergyGraph With {.Name = "Porch"}
            energy.BuildGraphDeviceDropList()
            energy.BuildGraphDeviceDropList()
            energy.PopulateGraph(New Specialized.NameValueCollection From {{"GraphID", "0"}, {"GraphName", "Porch"}})
            Assert.Equal(meter.dvRef & "," & heater.dvRef, energy.Graph.dvRefs)
        Finally
            Global_Vars.gEnergySizeMB = keepSize
            Global_Vars2.HSDBEnergy = keepDB
        End Try
    End Sub

    <Fact>
    Public Sub ADynamicEnergyLayerStartsOnTheFirstDayOfItsInterval()
        Dim energy As New WebUIEnergyPageBuilder("energy dates test")
        Dim afternoon As New DateTime(2026, 5, 15, 14, 30, 0)
        Assert.Equal(New DateTime(2026, 5, 1), energy.SetToIntervalFirst(afternoon, WebUIEnergyPageBuilder.eInterval.Month))
        Assert.Equal(New DateTime(2026, 4, 1), energy.SetToIntervalFirst(afternoon, WebUIEnergyPageBuilder.eInterval.Quarter))
        Assert.Equal(New DateTime(2026, 1, 1), energy.SetToIntervalFirst(afternoon, WebUIEnergyPageBuilder.eInterval.Year))
    End Sub

End Class
