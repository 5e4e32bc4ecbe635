Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports Scheduler

''' <summary>
''' A program folder of a page-test class's own (the views' html tree, Data and the folders it names)
''' with an admin user of the core's user list, and the views rendered and posted to through the
''' core's page code (Web_UI_BootstrapDefault.GetPage and postBackProc).
''' </summary>
Public MustInherit Class PagesFolder
    Implements IDisposable

    Protected ReadOnly USER As String
    Protected ReadOnly Folder As String
    Private ReadOnly keepExePath As String = Global_Vars2.gExePath
    ''' <summary>The web server as it was before the folder made one.</summary>
    Friend ReadOnly keepWebServer As Web_Server = Global_Vars.gWebServer
    Protected ReadOnly page As New Web_UI_BootstrapDefault(Web_UI_BootstrapDefault.PAGE_NAME)

    Protected Sub New(ByVal name As String, ByVal ParamArray folders As String())
        USER = name
        Folder = Path.Combine(Path.GetTempPath(), name & "_" & Guid.NewGuid.ToString("N"))
        EngineHarness.StartEngine()
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        If Global_Vars2.gHSPI Is Nothing Then Global_Vars2.gHSPI = New clsHSPI
        SyncLock Global_Lists.UserList.SyncRoot
            If Not Global_Lists.UserList.ContainsKey(USER) Then
                Global_Lists.UserList.Add(USER, New Users With {.username = USER, .password = USER & "-pw", .Rights = Users.UserRights.vAdmin})
            End If
        End SyncLock
        CopyTree(HtmlTree(), Path.Combine(Folder, "html"))
        For Each d As String In {"Data"}.Concat(folders)
            Directory.CreateDirectory(Path.Combine(Folder, d))
        Next
        Global_Vars2.gExePath = Folder
        If Global_Vars.gWebServer Is Nothing Then Global_Vars.gWebServer = New Web_Server
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Global_Vars2.gExePath = keepExePath
        Try
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>The html tree of the program (beside the tests' output, or 017_Scheduler/html).</summary>
    Friend Shared Function HtmlTree() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do While d IsNot Nothing
            If File.Exists(Path.Combine(d, "html", "devices.html")) Then Return Path.Combine(d, "html")
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Throw New DirectoryNotFoundException("html tree")
    End Function

    Friend Shared Sub CopyTree(ByVal src As String, ByVal dst As String)
        FileIO.FileSystem.CopyDirectory(src, dst)
    End Sub

    ''' <summary>The request of the user, with the browser's session cookie where one is given.</summary>
    Protected Function State(ByVal html As String, Optional ByVal cookie As String = Nothing) As StateObject
        Dim s As New StateObject With {.htmlpage = html, .UserName = USER}
        If cookie IsNot Nothing Then s.hdrs.Add("Cookie: session=" & cookie)
        Return s
    End Function

    Protected Function Render(ByVal html As String, Optional ByVal query As String = "", Optional ByVal cookie As String = Nothing) As String
        Return page.GetPage(State(html, cookie), query)
    End Function

    Protected Function Post(ByVal html As String, ByVal data As String, Optional ByVal cookie As String = Nothing) As String
        Return page.postBackProc(State(html, cookie), data)
    End Function

    ''' <summary>The hidden fields of a form of the view (its action ...), as the form posts them.</summary>
    Protected Shared Function HiddenFields(ByVal body As String, ByVal formId As String) As String
        Dim f As Match = Regex.Match(body, "<form id=""" & formId & """.*?</form>", RegexOptions.Singleline)
        Assert.True(f.Success, "no form " & formId & ": " & body)
        Return String.Join("&", From m As Match In Regex.Matches(f.Value, "<input type=""hidden"" name=""(\w+)"" value=""(\w+)"">") Select m.Groups(1).Value & "=" & m.Groups(2).Value)
    End Function

End Class
