Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit
Imports Scheduler

''' <summary>
''' The core, started as the program starts it (SC_main.Init) in an application domain of its own
''' (its own globals and its own Config\settings.ini), with its web server on 127.0.0.1 and a free
''' port and a program folder of its own (the html pages beside it, the default user).
''' </summary>
Partial Public Class CoreHost
    Inherits MarshalByRefObject

    Private sc As SC_main

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' SC_main.Init on a thread of its own, as the program calls it once on its main thread: Init
    ''' names its thread "Main", and a thread (such as the runner's) is named only once.
    ''' </summary>
    Public Sub Start(ByVal exePath As String)
        Global_Vars.gServerAddressBind = "127.0.0.1"
        Global_Utils.LogToConsole = (Environment.GetEnvironmentVariable("SCHEDULER_TEST_LOG") = "1")
        sc = New SC_main
        sc.SetPath(exePath)
        sc.SetEXEVersion("4.0.0.0")
        Dim failed As String = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              sc.Init()
                                          Catch ex As Exception
                                              failed = ex.ToString
                                          End Try
                                      End Sub)
        t.Start()
        t.Join()
        If failed IsNot Nothing Then Throw New InvalidOperationException("The core did not start: " & failed)
    End Sub

    ''' <summary>
    ''' Ends a core started in its own domain, as the fixtures end it: the core shut down as the
    ''' program shuts it down, then its domain (and the threads left in it) unloaded and its folder
    ''' removed; throws when the core did not report its shutdown complete.
    ''' </summary>
    Public Shared Sub EndIn(ByVal host As CoreHost, ByVal domain As AppDomain, ByVal folder As String)
        Dim done As Boolean = False
        Try
            done = host.ShutDown(120)
        Catch ex As Exception
        End Try
        ' The threads that the shutdown aborted end first: under Mono an abort that meets a thread
        ' as it starts or ends (its culture being restored) ends the whole test process.
        Threading.Thread.Sleep(2000)
        Try
            AppDomain.Unload(domain)
        Catch ex As Exception
        End Try
        Try
            Directory.Delete(folder, True)
        Catch ex As Exception
        End Try
        If Not done Then Throw New InvalidOperationException("The core did not report its shutdown complete within 120 s")
    End Sub

    ''' <summary>
    ''' As the window's File, Exit: SC_main.ShutDown, then the wait until the core reports its
    ''' shutdown complete (ShutDownApp has stopped its parts). False when it did not in time.
    ''' </summary>
    Public Function ShutDown(ByVal seconds As Integer) As Boolean
        If sc Is Nothing Then Return True
        sc.ShutDown()
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do Until sc.IsShutdown OrElse sw.Elapsed.TotalSeconds > seconds
            Threading.Thread.Sleep(50)
        Loop
        Return sc.IsShutdown
    End Function

    Public Function DeviceValue(ByVal ref As Integer) As Double
        Return Global_Vars.hsiface.DeviceValueEx(ref)
    End Function

    ''' <summary>The first feature of a device (the device itself when it has none).</summary>
    Public Function FeatureOf(ByVal ref As Integer) As Integer
        Dim dv As Classes.DeviceClass = Global_Utils.GetDeviceByRef(ref)
        If dv IsNot Nothing AndAlso dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Length > 0 Then Return dv.HSAssociatedDevices(0)
        Return ref
    End Function

    Public Sub AddUser(ByVal name As String, ByVal password As String)
        SyncLock Global_Lists.UserList.SyncRoot
            Global_Lists.UserList(name) = New Users With {.username = name, .password = password, .Rights = Users.UserRights.vAdmin}
        End SyncLock
    End Sub

    Public Function EventName(ByVal ref As Integer) As String
        Dim ev As Classes.EventClass = Global_Vars2.EventManager.GetEvent(ref)
        If ev Is Nothing Then Return Nothing
        Return ev.Name
    End Function
End Class

Public Class WebServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Folder As String
    Public ReadOnly Host As CoreHost
    Private ReadOnly Domain As AppDomain

    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "webserver_tests_" & Guid.NewGuid.ToString("N"))
        Dim bin As String = Path.Combine(Folder, "bin")
        Directory.CreateDirectory(Path.Combine(bin, "Config"))
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            Dim ext As String = Path.GetExtension(f).ToLower
            If (ext = ".dll" OrElse ext = ".pdb" OrElse ext = ".config") AndAlso Not Path.GetFileName(f).Contains("\") Then
                File.Copy(f, Path.Combine(bin, Path.GetFileName(f)))
            End If
        Next
        PagesFolder.CopyTree(PagesFolder.HtmlTree(), Path.Combine(Folder, "html"))
        ' a file of the program folder that requests for the html folder must not reach
        File.WriteAllText(Path.Combine(Folder, "outside.css"), "not-for-the-web")

        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Port = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        File.WriteAllText(Path.Combine(bin, "Config", "settings.ini"),
                          "[Settings]" & vbCrLf & "gWebSvrPort=" & Port.ToString & vbCrLf & "gServerAddressBind=127.0.0.1" & vbCrLf &
                          "gNoPW192=False" & vbCrLf & "gLaunchWebStartup=False" & vbCrLf & "DisableSplash=True" & vbCrLf)

        Domain = AppDomain.CreateDomain("core", Nothing, New AppDomainSetup With {.ApplicationBase = bin & Path.DirectorySeparatorChar})
        Host = CType(Domain.CreateInstanceAndUnwrap(GetType(CoreHost).Assembly.FullName, GetType(CoreHost).FullName), CoreHost)
        Host.Start(Folder)
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do Until Answers() OrElse sw.Elapsed.TotalSeconds > 120
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Private Function Answers() As Boolean
        Try
            Using c As New TcpClient
                c.Connect(IPAddress.Loopback, Port)
                Return True
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>A request to the server: the status code, the content type and the body.</summary>
    Public Function Request(ByVal method As String, ByVal page As String, Optional ByVal user As String = "default",
                            Optional ByVal password As String = "default", Optional ByVal form As String = Nothing) As (Status As Integer, Type As String, Body As String)
        Dim r As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & Port.ToString & page), HttpWebRequest)
        r.Method = method
        r.KeepAlive = False
        r.Timeout = 60000
        r.ReadWriteTimeout = 60000
        If user IsNot Nothing Then r.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(user & ":" & password)))
        If form IsNot Nothing Then
            Dim b() As Byte = Encoding.UTF8.GetBytes(form)
            r.ContentType = "application/x-www-form-urlencoded"
            r.ContentLength = b.Length
            Using s As Stream = r.GetRequestStream
                s.Write(b, 0, b.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(r.GetResponse, HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Using rd As New StreamReader(resp.GetResponseStream)
                Return (CInt(resp.StatusCode), resp.ContentType, rd.ReadToEnd)
            End Using
        End Using
    End Function

    ''' <summary>The raw answer to a GET whose path the client sends as it is (e.g. with "..").</summary>
    Public Function RawGet(ByVal page As String, Optional ByVal headers As String = "") As String
        Using c As New TcpClient
            c.Connect(IPAddress.Loopback, Port)
            c.ReceiveTimeout = 60000
            Dim s As NetworkStream = c.GetStream
            Dim req() As Byte = Encoding.ASCII.GetBytes("GET " & page & " HTTP/1.0" & vbCrLf & "Host: 127.0.0.1" & vbCrLf &
                                                       "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("default:default")) & vbCrLf & headers & vbCrLf)
            s.Write(req, 0, req.Length)
            Using rd As New StreamReader(s)
                Return rd.ReadToEnd
            End Using
        End Using
    End Function

    ''' <summary>The core shut down as the program shuts it down, then its domain (and the threads left in it) unloaded.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CoreHost.EndIn(Host, Domain, Folder)
    End Sub
End Class

''' <summary>
''' The core's web server on 127.0.0.1: logins, the licence gate in front of the pages (no licence
''' is found here), static files, ASP and ASP.NET pages, and the page posts that create and
''' control a device and create an event.
''' </summary>
Public Class WebServerTests
    Implements IClassFixture(Of WebServerFixture)

    Private ReadOnly F As WebServerFixture

    Public Sub New(ByVal fixture As WebServerFixture)
        F = fixture
    End Sub

    <Fact>
    Public Sub LoginsAreCheckedAndAWrongPasswordIsRefused()
        Dim ok = F.Request("GET", "/about")
        Assert.Equal(200, ok.Status)
        Assert.Contains("About", ok.Body)
        Assert.Equal(401, F.Request("GET", "/about", "default", "wrong").Status)
        Assert.Equal(401, F.Request("GET", "/about", Nothing).Status)
        Assert.Equal(401, F.Request("POST", "/devices.html", "default", "wrong", "action=update_status").Status)
    End Sub

    <Fact>
    Public Sub APasswordWithAColonLogsIn()
        F.Host.AddUser("colon", "pass:word")
        Assert.Equal(200, F.Request("GET", "/about", "colon", "pass:word").Status)
        Assert.Equal(401, F.Request("GET", "/about", "colon", "pass").Status)
    End Sub

    <Fact>
    Public Sub WithoutALicenceThePagesLeadToTheRegistrationPage()
        For Each page As String In {"/devices.html", "/events.html", "/log.html", "/timerscounters.html", "/energy.html",
                                    "/deviceutility", "/Events", "/files", "/json?request=getstatus"}
            Dim r = F.Request("GET", page)
            Assert.Equal(200, r.Status)
            Assert.True(r.Body.Contains("URL=/register.html"), page & " answered: " & r.Body)
        Next
        Dim reg = F.Request("GET", "/register.html")
        Assert.Equal(200, reg.Status)
        Assert.Contains("<title>Registration</title>", reg.Body)
        Assert.Contains("""Registration"":""REGISTER_REQUIRED""", F.Request("GET", "/json?request=register").Body)
    End Sub

    <Fact>
    Public Sub StaticFilesAreServedFromTheHtmlFolderOnly()
        Dim css = F.Request("GET", "/css/site.css")
        Assert.Equal(200, css.Status)
        Assert.StartsWith("text/css", css.Type)
        Dim js = F.Request("GET", "/js/site.js")
        Assert.Equal(200, js.Status)
        Assert.Contains("hsPage", js.Body)
        Dim outside As String = F.RawGet("/../outside.css")
        Assert.DoesNotContain(" 200 ", outside.Split(CChar(vbLf))(0))
        Assert.DoesNotContain("not-for-the-web", outside)
        Assert.NotEqual(200, F.Request("GET", "/css/missing.css").Status)
    End Sub

    <Fact>
    Public Sub AStaticFileIsSentForAnUnreadableDateAndARangeEndsAtItsEnd()
        Dim css As String = F.Request("GET", "/css/site.css").Body
        Dim unread As String = F.RawGet("/css/site.css", "If-Modified-Since: not a date" & vbCrLf)
        Assert.Contains(" 200 ", unread.Split(CChar(vbLf))(0))
        Dim ranged As String = F.RawGet("/css/site.css", "Range: bytes=0-99999999" & vbCrLf)
        Assert.Contains(" 206 ", ranged.Split(CChar(vbLf))(0))
        Assert.Equal(css, ranged.Substring(ranged.IndexOf(vbCrLf & vbCrLf) + 4))
    End Sub

    <Fact>
    Public Sub ACharacterSplitBetweenTwoReadsOfAPostIsKept()
        Dim body() As Byte = Encoding.UTF8.GetBytes("action=new_event&groupid=-1&eventname=Caf" & ChrW(233))
        Dim head() As Byte = Encoding.ASCII.GetBytes("POST /events.html HTTP/1.0" & vbCrLf & "Content-Type: application/x-www-form-urlencoded" & vbCrLf &
                                                    "Authorization: Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("default:default")) & vbCrLf &
                                                    "Content-Length: " & body.Length.ToString & vbCrLf & vbCrLf)
        Using c As New TcpClient
            c.NoDelay = True
            c.Connect(IPAddress.Loopback, F.Port)
            c.ReceiveTimeout = 60000
            Dim s As NetworkStream = c.GetStream
            ' the headers and the body up to the middle of the last character, then the rest
            Dim first() As Byte = head.Concat(body.Take(body.Length - 1)).ToArray
            s.Write(first, 0, first.Length)
            Threading.Thread.Sleep(500)
            s.Write(body, body.Length - 1, 1)
            Dim m = RegularExpressions.Regex.Match(New StreamReader(s).ReadToEnd, "events\.html\?ref=(\d+)")
            Assert.True(m.Success)
            Assert.Equal("Caf" & ChrW(233), F.Host.EventName(CInt(m.Groups(1).Value)))
        End Using
    End Sub

    <Fact>
    Public Sub ADeviceIsCreatedAndControlledThroughTheDevicesPage()
        Dim created = F.Request("POST", "/devices.html", form:="action=new_device&device_type=virtual&virtual_device_name=Lamp")
        Assert.Equal(200, created.Status)
        Dim m = RegularExpressions.Regex.Match(created.Body, "devices\.html\?ref=(\d+)")
        Assert.True(m.Success, created.Body)
        Dim feature As Integer = F.Host.FeatureOf(CInt(m.Groups(1).Value))
        Assert.Equal(200, F.Request("POST", "/devices.html", form:="action=control&ref=" & feature.ToString & "&value=100").Status)
        Assert.Equal(100.0, F.Host.DeviceValue(feature))
        Assert.Equal(200, F.Request("POST", "/devices.html", form:="action=control&ref=" & feature.ToString & "&value=0").Status)
        Assert.Equal(0.0, F.Host.DeviceValue(feature))
    End Sub

    <Fact>
    Public Sub AnEventIsCreatedThroughTheEventsPage()
        Dim created = F.Request("POST", "/events.html", form:="action=new_event&groupid=-1&eventname=Porch%20light")
        Assert.Equal(200, created.Status)
        Dim m = RegularExpressions.Regex.Match(created.Body, "events\.html\?ref=(\d+)")
        Assert.True(m.Success, created.Body)
        Assert.Equal("Porch light", F.Host.EventName(CInt(m.Groups(1).Value)))
    End Sub

    <Fact>
    Public Sub AnAspPageShowsItsFileIncludeAndPassesAnEmptyBlock()
        Dim html As String = Path.Combine(F.Folder, "html")
        File.WriteAllText(Path.Combine(html, "part.inc"), "included-part")
        File.WriteAllText(Path.Combine(html, "incpage.asp"), "<!--#include file=""part.inc""-->|<% Response.Write(""from-script"") %>")
        Dim inc = F.Request("POST", "/incpage.asp", form:="a=1")
        Assert.Equal(200, inc.Status)
        Assert.Contains("included-part", inc.Body)
        Assert.Contains("from-script", inc.Body)

        File.WriteAllText(Path.Combine(html, "emptyblock.asp"), "before<% %>after")
        Dim empty = F.Request("POST", "/emptyblock.asp", form:="a=1")
        Assert.Equal(200, empty.Status)
        Assert.Contains("before", empty.Body)
        Assert.Contains("after", empty.Body)
    End Sub

    <Fact>
    Public Sub AnAspxPageAnswersAPostWithAOneCharacterBody()
        File.WriteAllText(Path.Combine(F.Folder, "html", "emptypost.aspx"), "<%@ Page Language=""C#"" %>aspx-answer")
        Dim r = F.Request("POST", "/emptypost.aspx", form:="a")
        Assert.Equal(200, r.Status)
        Assert.Contains("aspx-answer", r.Body)
    End Sub

    <Fact>
    Public Sub APageAskedWithAQueryEndingInAPictureNameStillNeedsALogin()
        Assert.Equal(200, F.Request("GET", "/css/site.css", Nothing).Status)
        Assert.Equal(401, F.Request("GET", "/devices.html?photo=garden.jpg", Nothing).Status)
        Assert.Equal(200, F.Request("GET", "/devices.html?photo=garden.jpg").Status)
    End Sub

    <Fact>
    Public Sub ALoginToTheLinuxToolsCountsForTheVisitorWhoLoggedInOnly()
        ' a stand-in for the unit's password check script, which accepts the password
        Dim check As String = Path.Combine(Environment.CurrentDirectory, "check_passwd")
        File.WriteAllText(check, "#!/bin/sh" & vbLf & "exit 0" & vbLf)
        Process.Start("chmod", "+x " & check).WaitForExit()
        Try
            F.Host.AddUser("second", "visitor")
            Assert.Contains("show_tools=yes", F.Request("POST", "/LinuxTools", form:="id=toolslogin&toolsuser=homeseer&toolspassword=system").Body)
            Assert.DoesNotContain("show_tools=yes", F.Request("POST", "/LinuxTools", form:="id=command&commandtext=ls").Body)
            Assert.Contains("show_tools=yes", F.Request("POST", "/LinuxTools", "second", "visitor", "id=command&commandtext=ls").Body)
        Finally
            File.Delete(check)
        End Try
        ' without the password check script no tools login is taken
        Assert.Contains("Password incorrect", F.Request("POST", "/LinuxTools", form:="id=toolslogin&toolsuser=homeseer&toolspassword=system").Body)
    End Sub

End Class
