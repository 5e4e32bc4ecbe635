Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit
Imports Scheduler

''' <summary>
''' The views' own forms posted as a browser posts them, through the core's page code
''' (Web_UI_BootstrapDefault.GetPage and postBackProc): the setup page's tabs and settings, the
''' devices page's new device and the uploads of the backup, categories and event pages; and the
''' phone pages through the web server's request switches.
''' </summary>
<Collection("Run alone")>
Public Class WebViewsTests
    Inherits PagesFolder

    Private ReadOnly keepSettings As CiniFile = Global_Vars2.gSettingsINI

    Public Sub New()
        MyBase.New("viewstest", "Config")
        ' the settings file, opened as the start opens it
        Global_Vars2.gSettingsINI = New CiniFile With {.INIFile = Path.Combine(Folder, "Config", "settings.ini")}
    End Sub

    Public Overrides Sub Dispose()
        Global_Vars2.gSettingsINI = keepSettings
        Global_UtilsHS4.functions.setup_tab_selected_id = ""
        MyBase.Dispose()
    End Sub

    ''' <summary>A setting as the next start finds it: in Config\settings.ini on disk.</summary>
    Private Function Saved(ByVal name As String) As String
        For Each l As String In File.ReadAllLines(Path.Combine(Folder, "Config", "settings.ini"))
            If l.StartsWith(name & "=") Then Return l.Substring(name.Length + 1)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub ASettingChangedOnTheSetupPageIsSavedAndShown()
        Dim keep As String() = {Global_Vars.gLatitude, Global_Vars.gLongitude, Global_Vars.gSMTPServer}
        Try
            ' the general tab: latitude and longitude, the longitude shown as it was saved
            Global_UtilsHS4.functions.setup_tab_selected_id = ""
            Dim general As String = Render("setup.html")
            Post("setup.html", HiddenFields(general, "generalform") & "&gLatitude=40.5&gLongitude=71.03")
            Assert.Equal("40.5", Saved("gLatitude"))
            Assert.Equal("71.03", Saved("gLongitude"))
            general = Render("setup.html")
            Assert.Contains("name=""gLatitude"" value=""40.5""", general)
            Assert.Contains("name=""gLongitude"" value=""71.03""", general)

            ' the e-mail tab, opened by its tab button
            Assert.Contains("{action: 'change_tab', id: 'email'}", general)
            Post("setup.html", "action=change_tab&id=email")
            Dim email As String = Render("setup.html")
            Post("setup.html", HiddenFields(email, "emailform") & "&gSMTPServer=127.0.0.1")
            Assert.Equal("127.0.0.1", Saved("gSMTPServer"))
            Assert.Contains("name=""gSMTPServer"" value=""127.0.0.1""", Render("setup.html"))
        Finally
            Global_Vars.gLatitude = keep(0)
            Global_Vars.gLongitude = keep(1)
            Global_Vars.gSMTPServer = keep(2)
        End Try
    End Sub

    <Fact>
    Public Sub ANewDeviceIsMadeFromTheDevicesPageForm()
        Dim answer As String = Post("devices.html", HiddenFields(Render("devices.html"), "newdevice") & "&virtual_device_name=Garage%20light")
        Dim m As Match = Regex.Match(answer, "devices\.html\?ref=(\d+)")
        Assert.True(m.Success, answer)
        Assert.Equal("Garage light", Global_Utils.GetDeviceByRef(CInt(m.Groups(1).Value)).HSName)
    End Sub

    <Fact>
    Public Sub AFileUploadedOnTheBackupCategoriesOrEventPageIsTakenFromTheTempFolder()
        ' the uploads as the web server posts them: the file in temp\, its own name beside it
        For Each d As String In {"temp", "Media", Path.Combine("html", "backups")}
            Directory.CreateDirectory(Path.Combine(Folder, d))
        Next
        File.WriteAllText(Path.Combine(Folder, "temp", "post2"), "uploaded file")
        File.WriteAllText(Path.Combine(Folder, "Data", "upload_test.txt"), "data of the test")
        Dim posted As String = Uri.EscapeDataString(Path.Combine(Folder, "temp", "post2"))
        Dim other As String = Uri.EscapeDataString(Path.Combine(Folder, "Data", "upload_test.txt"))

        ' the backup page's restore upload; a temp-file field that names a file outside the temp folder: nothing is copied
        Post("backup.html", "uploadfile=true&upload_config_Temp_File=" & posted & "&upload_config_Original_File=upload1.zip")
        Assert.Equal("uploaded file", File.ReadAllText(Path.Combine(Folder, "html", "backups", "upload1.zip")))
        Post("backup.html", "uploadfile=true&upload_config_Temp_File=" & other & "&upload_config_Original_File=upload2.zip")
        Assert.False(File.Exists(Path.Combine(Folder, "html", "backups", "upload2.zip")))

        ' a category's image
        Dim cats As New Web_UI_CategoriesDisplay(Web_UI_CategoriesDisplay.PAGE_NAME)
        Dim cat As String = Global_Vars2.gCategories.AddCategoryByName("Upload test", "")
        Dim f As String = "&CatFileUpload_" & cat & "_Temp_File="
        cats.postBackProc(State("categories"), "action=uploadfile&guid=" & cat & f & posted & "&CatFileUpload_" & cat & "_Original_File=cat1.png")
        Assert.Equal("uploaded file", File.ReadAllText(Path.Combine(Folder, "html", "images", "Categories", "cat1.png")))
        cats.postBackProc(State("categories"), "action=uploadfile&guid=" & cat & f & other & "&CatFileUpload_" & cat & "_Original_File=cat2.png")
        Assert.False(File.Exists(Path.Combine(Folder, "html", "images", "Categories", "cat2.png")))

        ' the play-audio action of an event, as the event page uploads its file
        Dim ev = EngineHarness.AddEvent("Upload chime", {New Classes.EvTrig_MANUAL}, {New Classes.EvACT_PLAYAUDIOFILE})
        Dim keepRef As String = Global_UtilsHS4.functions.refid
        Global_UtilsHS4.functions.refid = ev.evRef.ToString
        Try
            Post("event.html", "action=action_playaudio_set_file&index=0&grpact=false&qqfile=chime1.wav&PlayFileUpload_Temp_File=" & posted)
            Assert.Equal("uploaded file", File.ReadAllText(Path.Combine(Folder, "Media", "chime1.wav")))
            Post("event.html", "action=action_playaudio_set_file&index=0&grpact=false&qqfile=chime2.wav&PlayFileUpload_Temp_File=" & other)
            Assert.False(File.Exists(Path.Combine(Folder, "Media", "chime2.wav")))
        Finally
            Global_UtilsHS4.functions.refid = keepRef
        End Try
    End Sub

End Class

''' <summary>
''' The phone pages (/hspw, the name that their own links and menus use) through the web server's
''' GET and POST switches, after a call on the stand-in line of the phone fixture. The request is
''' read by Web_Server.ServerRead from a loopback socket, past the licence check: the test marks the
''' program's licence as confirmed (in memory, for the request) and takes it back.
''' </summary>
<Collection("Phone")>
Public Class PhonePageTests

    Private Const USER As String = "phonetest"
    Private ReadOnly F As PhoneFixture

    Public Sub New(ByVal fixture As PhoneFixture)
        F = fixture
        F.Reset()
    End Sub

    Private Shared Function Serve(ByVal request As String) As String
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Using c As New TcpClient("127.0.0.1", CType(l.LocalEndpoint, IPEndPoint).Port)
            Dim s As Socket = l.AcceptSocket()
            l.Stop()
            Global_Vars.gWebServer.ServerRead(request, New StateObject With {.workSocket = s})
            Try
                s.Shutdown(SocketShutdown.Both)
                s.Close()
            Catch ex As Exception
            End Try
            Using rd As New StreamReader(c.GetStream)
                Return rd.ReadToEnd
            End Using
        End Using
    End Function

    <Fact>
    Public Sub ThePhonePageListsTheCallLogAfterACall()
        F.Send("RING")
        F.Send("CID SMITH BOB|5551234567")
        Dim log As String = Path.Combine(F.ProgramFolder, "Data", "HSPhone", "Callers.log")
        Assert.True(EngineHarness.WaitFor(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("5551234567"), 5), "the call is not in the call log")
        F.Line.LineReset()

        If Global_Vars.gWebServer Is Nothing Then Global_Vars.gWebServer = New Web_Server
        If Web_Server.confPage Is Nothing Then Web_Server.confPage = New Web_Server.confPageBuilder("")
        SyncLock Global_Lists.UserList.SyncRoot
            If Not Global_Lists.UserList.ContainsKey(USER) Then
                Global_Lists.UserList.Add(USER, New Users With {.username = USER, .password = "phone-pw", .Rights = Users.UserRights.vAdmin})
            End If
        End SyncLock
        Dim auth As String = "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(USER & ":phone-pw")) & vbCrLf

        Dim reg As Type = GetType(clsRegister)
        Dim confirmed As IDictionary = CType(reg.GetField("Confirmed", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), IDictionary)
        Dim checked As HashSet(Of String) = CType(reg.GetField("Checked", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), HashSet(Of String))
        Dim record As Object = Activator.CreateInstance(reg.GetNestedType("LicenseRecord", BindingFlags.NonPublic), True)
        record.GetType.GetField("Mode").SetValue(record, HomeSeerAPI.Enums.REGISTRATION_MODES.REG_REGISTERED)
        Dim keepExePath As String = Global_Vars2.gExePath
        Global_Vars2.gExePath = F.ProgramFolder
        Try
            SyncLock confirmed
                confirmed("hs4") = record
                checked.Add("hs4")
            End SyncLock
            Dim page As String = Serve("GET /hspw?page=callerid HTTP/1.0" & vbCrLf & auth & vbCrLf)
            SyncLock confirmed
                confirmed.Remove("hs4")
                checked.Remove("hs4")
            End SyncLock
            Assert.StartsWith("HTTP/1.0 200", page)
            Assert.Contains("Caller ID", page)
            Assert.Contains("""Bob Smith"",""555-123-4567""", page)
            ' the page's own forms post to the same name
            Dim posted As String = Serve("POST /hspw HTTP/1.0" & vbCrLf & auth & "Content-Length: 13" & vbCrLf & vbCrLf & "page=callerid")
            Assert.Contains("""Bob Smith"",""555-123-4567""", posted)
            Assert.Contains("<title>", posted)
        Finally
            SyncLock confirmed
                confirmed.Remove("hs4")
                checked.Remove("hs4")
            End SyncLock
            Global_Vars2.gExePath = keepExePath
        End Try
    End Sub

End Class
