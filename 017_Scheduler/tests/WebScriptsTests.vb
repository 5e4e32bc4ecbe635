Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes

''' <summary>
''' The run-script, edit-script and bulk-edit views, rendered and posted to as their controls post,
''' through the core's page code (Web_UI_BootstrapDefault.GetPage and postBackProc) in a program
''' folder of their own, with an admin user of the core's user list.
''' </summary>
<Collection("Run alone")>
Public Class WebScriptsTests
    Inherits PagesFolder

    Public Sub New()
        MyBase.New("scriptstest", "Config", "scripts", "temp")
        ' an immediate "&n" command is compiled against <exe>/Scheduler.dll and <exe>/HSCF.dll
        For Each dll As String In {"Scheduler.dll", "HSCF.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dll), Path.Combine(Folder, dll))
        Next
        Global_Vars.gLogEnabled = True
    End Sub

    <Fact>
    Public Sub TheRunScriptPageRunsACommandAndShowsItsAnswer()
        Dim body As String = Render("runscript.html")
        Assert.Contains("id=""response""", body)
        Dim form As String = HiddenFields(body, "runscript")
        Dim mark As Integer = If(Global_Vars2.gLogTempData, "").Length
        Dim answer As String = Post("runscript.html", form & "&scriptcommand=" & Uri.EscapeDataString("&hs.WriteLog(""Run"",""from the page"")"))
        ' the VBScript command runs once and writes its line; its answer (a Sub's: empty) fills the response div
        Assert.Equal(1, Regex.Matches(Global_Vars2.gLogTempData.Substring(mark), "~!~Run~!~from the page").Count)
        Assert.Contains("[""div"",""response"",""""]", answer)
        Assert.Contains("[""div"",""response"",""42""]", Post("runscript.html", form & "&scriptcommand=" & Uri.EscapeDataString("&6*7")))
    End Sub

    <Fact>
    Public Sub AScriptSavedOnTheEditPageIsInTheScriptsFolder()
        Dim text As String = "Sub Main(parm as object)" & vbCrLf & "  hs.WriteLog(""Porch"", ""a < b"")" & vbCrLf & "End Sub"
        Post("editscript.html", HiddenFields(Render("editscript.html"), "editscript") & "&file=Porch.vb&script_text=" & Uri.EscapeDataString(text))
        Assert.Equal(text, File.ReadAllText(Path.Combine(Folder, "scripts", "Porch.vb")))
        ' listed on the run-script page and opened from there
        Assert.Contains("<a href=""/editscript.html?file=Porch.vb"">Porch.vb</a>", Render("runscript.html"))
        Assert.Contains("hs.WriteLog(&quot;Porch&quot;, &quot;a &lt; b&quot;)", Render("editscript.html", "file=Porch.vb"))
    End Sub

    <Fact>
    Public Sub BulkEditSetsDoNotLogOnTwoDevices()
        Dim a As DeviceClass = EngineHarness.AddDevice("Bulk lamp A")
        Dim b As DeviceClass = EngineHarness.AddDevice("Bulk lamp B")
        Dim c As DeviceClass = EngineHarness.AddDevice("Bulk lamp C")
        Try
            ' the devices page's button opens the bulk edit page
            Assert.Contains("action: 'set_bulk_edit'", Render("devices.html"))
            Assert.Contains("[""cmd"",""newpage"",""bulk_edit.html""]", Post("devices.html", "action=set_bulk_edit"))
            Dim body As String = Render("bulk_edit.html")
            Assert.Contains("bulk('bulk_enable_nolog')", body)
            ' its "Do not log: On" button, with two devices ticked, posts to the devices page
            For Each dv As DeviceClass In {a, b}
                Assert.Contains("<input type=""checkbox"" id=""chk_" & dv.HSRef & """", body)
            Next
            Post("devices.html", "checked=" & a.HSRef & "," & b.HSRef & "&action=bulk_enable_nolog")
            Assert.Equal(8UI, a.Misc And 8UI)
            Assert.Equal(8UI, b.Misc And 8UI)
            Assert.Equal(0UI, c.Misc And 8UI)
            Assert.Matches("\(" & b.HSRef & "\)</small></td>\s*<td>do not log", Render("bulk_edit.html"))
        Finally
            Global_UtilsHS4.functions.checkedDevices.Clear()
            SyncLock Global_Lists.DeviceListSL.SyncRoot
                For Each dv As DeviceClass In {a, b, c}
                    Global_Lists.DeviceListSL.Remove("K" & dv.HSRef)
                Next
            End SyncLock
        End Try
    End Sub

End Class
