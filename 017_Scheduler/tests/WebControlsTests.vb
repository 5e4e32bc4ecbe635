Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports Scheduler

''' <summary>
''' The controls of the shipped views that post what their handlers read, through the core's own
''' page code (Web_UI_BootstrapDefault.GetPage and postBackProc) in a program folder of their own,
''' with an admin user: the log's date filter, a timer's elapsed time, the package search and the
''' devices page's live status.
''' </summary>
<Collection("Run alone")>
Public Class WebControlsTests
    Inherits PagesFolder

    Private ReadOnly keepDownloadTime As Date = Global_UtilsHS4.functions.last_updater_download_time

    Public Sub New()
        MyBase.New("controlstest")
    End Sub

    Public Overrides Sub Dispose()
        Global_UtilsHS4.functions.last_updater_download_time = keepDownloadTime
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub TheLogDateFilterShowsOnlyThatRange()
        ' the log as the start opens it, with entries of three days
        If Global_Vars2.HSDBLog Is Nothing Then Global_Vars2.HSDBLog = New AlvoTra.LogDatabase(Path.Combine(EngineHarness.RunFolder, "Logs", "Log.hsd"))
        If Global_Vars2.gLogSystem Is Nothing Then Global_Vars2.gLogSystem = New clsLogging(100000)
        Dim entries As New List(Of AlvoTra.LogDatabase.clsAddLog)
        For Each e As (t As Date, text As String) In {(#3/10/2001 10:00#, "before the range"), (#3/12/2001 12:00#, "inside the range"), (#3/15/2001 9:00#, "after the range")}
            entries.Add(New AlvoTra.LogDatabase.clsAddLog With {.Log_DateTime = e.t, .Log_Type = "Filter test", .Log_From = "test", .Log_Entry = e.text})
        Next
        Assert.True(Global_Vars2.HSDBLog.AddLogRecords(entries))
        Try
            Dim answer As String = Post("log.html", HiddenFields(Render("log.html"), "logfilter") & "&start_date=2001-03-11&start_time=00:00&end_date=2001-03-13&end_time=23:59")
            Assert.Contains("refresh", answer.ToLower)
            Dim body As String = Render("log.html")
            Assert.Contains("inside the range", body)
            Assert.DoesNotContain("before the range", body)
            Assert.DoesNotContain("after the range", body)
        Finally
            Post("log.html", "action=reset_time_filter")
        End Try
    End Sub

    <Fact>
    Public Sub ATimersElapsedTimeSetOnItsPageIsShown()
        Post("timerscounters.html", "action=new_timer&timername=Porch%20timer")
        Dim id As String = Global_Utils.EncodeHex("Porch timer")
        Try
            Dim form As Match = Regex.Match(Render("timerscounters.html"), "<form class=""set_elapsed"".*?name=""tid"" value=""" & id & """>.*?</form>", RegexOptions.Singleline)
            Assert.True(form.Success, "no elapsed time form for the timer")
            For Each field As String In {"days", "hours", "minutes", "seconds"}
                Assert.Contains("name=""" & field & """", form.Value)
            Next
            Post("timerscounters.html", "action=set_elapsed&tid=" & id & "&days=1&hours=2&minutes=3&seconds=4")
            Assert.Contains("<td id=""" & id & """>1.02:03:04</td>", Render("timerscounters.html"))
            ' running on, its cell is refreshed by the page's live update
            Post("timerscounters.html", "action=resume&tid=" & id)
            Assert.Matches("""" & id & """,\s*""1\.02:03:0\d""", Post("timerscounters.html", "action=update"))
        Finally
            Post("timerscounters.html", "action=delete_timer&tid=" & id)
        End Try
    End Sub

    <Fact>
    Public Sub AShopSearchNarrowsThePackageList()
        Global_UtilsHS4.functions.last_updater_download_time = DateTime.Now
        Dim porch As New UpdaterV2.clsUpdaterItem With {.PackageName = "Porch light script", .ID = "porchscript", .Version = "1.2.0.0", .UC = 63,
                                                      .Author = "the project", .ShortDescription = "Turns the porch light on at dusk"}
        Dim garden As New UpdaterV2.clsUpdaterItem With {.PackageName = "Garden sprinkler", .ID = "gardensprinkler", .Version = "2.0.0.0", .UC = 63,
                                                       .Author = "the project", .ShortDescription = "Waters the garden"}
        UpdaterV2.UpdaterPackages.Packages.AddRange({porch, garden})
        Try
            Dim body As String = Render("shop.html")
            Assert.Contains("Garden sprinkler", body)
            Post("shop.html", HiddenFields(body, "packagesearch") & "&search=porch")
            body = Render("shop.html")
            Assert.Contains("Porch light script", body)
            Assert.DoesNotContain("Garden sprinkler", body)
            Assert.Contains("name=""search"" value=""porch""", body)
            Post("shop.html", "action=clear_search")
            Assert.Contains("Garden sprinkler", Render("shop.html"))
        Finally
            UpdaterV2.UpdaterPackages.Packages.Remove(porch)
            UpdaterV2.UpdaterPackages.Packages.Remove(garden)
            Global_UtilsHS4.functions.selected_plugin_search = ""
        End Try
    End Sub

    <Fact>
    Public Sub TheDevicesLiveStatusShowsAChangeMadeAfterThePageOpened()
        Dim made As String = Post("devices.html", "action=new_device&device_type=virtual&virtual_device_name=Hall%20lamp")
        Dim root As Integer = CInt(Regex.Match(made, "devices\.html\?ref=(\d+)").Groups(1).Value)
        Dim feature As Integer = Global_Utils.GetDeviceByRef(root).HSAssociatedDevices(0)

        ' the browser's session opens the page; the lamp is then switched on (from another page)
        Dim session As String = "4729"
        Dim body As String = Render("devices.html", cookie:=session)
        Assert.Contains("<tbody id=""card_update_" & root.ToString & """>", body)
        Assert.Contains("id=""status_" & feature.ToString & """>Off</td>", body)
        Dim count As String = Regex.Match(body, "device_count: (\d+)").Groups(1).Value
        Post("devices.html", "action=control&ref=" & feature.ToString & "&value=100")

        ' the page's live update gets the lamp's rows again, with its new status
        Dim live As String = Post("devices.html", "action=update_status&device_count=" & count & "&viewmode=List", session)
        Assert.Contains("card_update_" & root.ToString, live)
        Assert.Matches("status_" & feature.ToString & "\\?"">On<", live)
    End Sub

End Class
