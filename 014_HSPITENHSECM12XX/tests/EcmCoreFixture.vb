Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Scheduler
Imports Xunit

''' <summary>
''' The core, started as the program starts it (SC_main.Init), in an application domain of its own
''' over a program folder of its own: the core and the plug-in dll beside it, the html tree with
''' the plug-in's pages (html/tenHsEcm12xx) and their dll (html/bin), settings that enable the
''' plug-in, a web server on 127.0.0.1, the plug-in's UDP port on 127.0.0.1 and the Z-Wave interface on
''' the controller stand-in.
''' </summary>
Public Class EcmCoreHost
    Inherits MarshalByRefObject

    Private sc As SC_main

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Sub Start(ByVal exePath As String)
        Global_Vars.gServerAddressBind = "127.0.0.1"
        Global_Utils.LogToConsole = (Environment.GetEnvironmentVariable("SCHEDULER_TEST_LOG") = "1")
        sc = New SC_main
        sc.SetPath(exePath)
        sc.SetEXEVersion("4.0.0.0")
        sc.Init()
    End Sub

    ''' <summary>
    ''' As the window's File, Exit: the core shut down (plug-ins, Z-Wave, web server, its threads), so
    ''' that none of its threads starts itself again while the domain unloads.
    ''' </summary>
    Public Sub StopCore()
        If sc Is Nothing Then Exit Sub
        sc.ShutDown()
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do Until sc.IsShutdown OrElse sw.Elapsed.TotalSeconds > 120
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>The plug-ins the plug-in manager found in the program folder (names).</summary>
    Public Function PluginsFound() As String()
        Dim l As New List(Of String)
        For Each pi As Classes.clsPlugInfo In Global_Vars2.gHSPI.PluginInfos
            l.Add(pi.PluginName)
        Next
        Return l.ToArray
    End Function

    ''' <summary>The running plug-ins as the API lists them ("name:instance").</summary>
    Public Function PluginsRunning() As String()
        Return If(Global_Vars.hsiface.GetPluginsList, New String() {})
    End Function

    ''' <summary>The names of the devices whose interface is iface.</summary>
    Public Function DevicesOf(ByVal iface As String) As String()
        Dim l As New List(Of String)
        SyncLock Global_Lists.DeviceListSL.SyncRoot
            For Each o As Object In Global_Lists.DeviceListSL.Values
                Dim dv As Classes.DeviceClass = TryCast(o, Classes.DeviceClass)
                If dv IsNot Nothing AndAlso dv.Interface(Nothing) = iface Then l.Add(dv.Location & " " & dv.Name)
            Next
        End SyncLock
        Return l.ToArray
    End Function

    Public Function DeviceValue(ByVal name As String) As Double
        Return Global_Vars.hsiface.DeviceValueEx(Global_Vars.hsiface.GetDeviceRefByName(name))
    End Function

    Public Function DeviceString(ByVal name As String) As String
        Return Global_Vars.hsiface.DeviceStringByName(name)
    End Function

    ''' <summary>A setting of the plug-in (its ini file in Config).</summary>
    Public Function PluginSetting(ByVal section As String, ByVal key As String) As String
        Return Global_Vars.hsiface.GetINISetting(section, key, "", "tenHsEcm12xx.ini")
    End Function

    ''' <summary>
    ''' Runs a page through the web server's ASP.NET host (made as the web server makes it on the
    ''' first page request): method GET or POST with a form body; returns the page's answer.
    ''' </summary>
    Public Function AspPage(ByVal method As String, ByVal page As String, ByVal query As String, ByVal form As String) As String
        If Global_Vars2.ASPHostsCache Is Nothing Then Global_Vars.gWebServer.CreateASPNETHost()
        Dim h As ASPHost.ASPRuntimeHost = Global_Vars2.ASPHostsCache
        If h Is Nothing Then Throw New InvalidOperationException("no ASP.NET host")
        SyncLock h
            h.skt = Nothing
            h.action = method
            h.username = "default"
            h.remote_ip = "127.0.0.1"
            h.headers = New ArrayList From {"Host", "127.0.0.1"}
            If form IsNot Nothing Then
                h.headers.AddRange({"Content-Type", "application/x-www-form-urlencoded"})
                h.AddPostBuffer(System.Text.Encoding.UTF8.GetBytes(form), Nothing)
            End If
            Return h.ProcessRequestToString(page, query)
        End SyncLock
    End Function

    ''' <summary>The number of chart points the plug-in keeps.</summary>
    Public Function ChartPoints() As Integer
        Dim p As Object = Global_Vars.hsiface.Plugin("tenHsEcm12xx")
        If p Is Nothing Then Return -1
        Return CType(p, HSPI_TENHSECM12XX.HSPI).HourlyData.Count
    End Function

End Class

<CollectionDefinition("ecm core")>
Public Class EcmCoreCollection
    Implements ICollectionFixture(Of EcmCoreFixture)
End Class

Public Class EcmCoreFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly UdpPort As Integer
    Public ReadOnly Folder As String
    Public ReadOnly Host As EcmCoreHost
    ''' <summary>The energy monitor stand-in sending to the plug-in's port (one for all tests: its
    ''' counters must keep rising for the plug-in to take its packets).</summary>
    Public ReadOnly Sender As EnergyMonitor.EcmSender
    ''' <summary>The Z-Wave controller stand-in (with a thermostat node) that the core's Z-Wave interface reaches.</summary>
    Public ReadOnly Controller As New ZWaveController.SerialApiController
    Private ReadOnly Domain As AppDomain

    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "ecm_tests_" & Guid.NewGuid.ToString("N"))
        Dim here As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        Dim bin As String = Path.Combine(Folder, "html", "bin")
        Dim pages As String = Path.Combine(Folder, "html", "tenHsEcm12xx")
        CopyTree(HtmlTree(), Path.Combine(Folder, "html"))
        Directory.CreateDirectory(bin)
        Directory.CreateDirectory(pages)
        ' The program folder: the core, the plug-in and what they use.
        For Each f As String In Directory.GetFiles(here)
            Dim ext As String = Path.GetExtension(f).ToLower
            If ext = ".dll" OrElse ext = ".pdb" OrElse ext = ".config" OrElse ext = ".exe" Then File.Copy(f, Path.Combine(Folder, Path.GetFileName(f)))
        Next
        ' The pages' dll; the ASP.NET host copies the core beside it and finds the rest (the
        ' plug-in, ZedGraph) in the program folder.
        File.Copy(Path.Combine(here, "Options.dll"), Path.Combine(bin, "Options.dll"))
        For Each f As String In Directory.GetFiles(Path.Combine(here, "pages"), "*.aspx")
            File.Copy(f, Path.Combine(pages, Path.GetFileName(f)))
        Next

        Port = FreeTcpPort()
        UdpPort = FreeUdpPort()
        Dim zwPort As Integer = Controller.Start(IPAddress.Loopback, 0)
        File.WriteAllText(Path.Combine(Folder, "Config", "settings.ini"),
                          "[Settings]" & vbCrLf & "gWebSvrPort=" & Port.ToString & vbCrLf & "gServerAddressBind=127.0.0.1" & vbCrLf &
                          "gSelectedZwaveInterface=Ethernet" & vbCrLf & "gZwaveIPAddress=127.0.0.1" & vbCrLf & "gZwaveEthernetPort=" & zwPort.ToString & vbCrLf &
                          "gNoPW192=False" & vbCrLf & "gLaunchWebStartup=False" & vbCrLf & "DisableSplash=True" & vbCrLf &
                          "[Plugins]" & vbCrLf & "tenHsEcm12xx:=True" & vbCrLf)
        File.WriteAllText(Path.Combine(Folder, "Config", "tenHsEcm12xx.ini"),
                          "[General]" & vbCrLf & "UdpPort=" & UdpPort.ToString & vbCrLf & "SelectedNetworkInterface=127.0.0.1" & vbCrLf)

        File.WriteAllText(Path.Combine(Folder, "Config", "hspi_HSTouch.ini"),
                          "[Settings]" & vbCrLf & "PortNumber=" & FreeTcpPort().ToString & vbCrLf & "gFoscamDiscover=False" & vbCrLf)
        Sender = New EnergyMonitor.EcmSender(UdpPort)

        Domain = AppDomain.CreateDomain("core", Nothing, New AppDomainSetup With {.ApplicationBase = Folder & Path.DirectorySeparatorChar})
        Host = CType(Domain.CreateInstanceAndUnwrap(GetType(EcmCoreHost).Assembly.FullName, GetType(EcmCoreHost).FullName), EcmCoreHost)
        ' On a thread of its own: the start-up names its thread, and a thread is named only once.
        Dim failed As Exception = Nothing
        Dim starter As New Threading.Thread(Sub()
                                                Try
                                                    Host.Start(Folder)
                                                Catch ex As Exception
                                                    failed = ex
                                                End Try
                                            End Sub)
        starter.Start()
        starter.Join()
        If failed IsNot Nothing Then Throw New InvalidOperationException("The core did not start", failed)
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do Until (Answers() AndAlso Host.PluginsRunning.Contains("tenHsEcm12xx:")) OrElse sw.Elapsed.TotalSeconds > 120
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Private Shared Function FreeTcpPort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Shared Function FreeUdpPort() As Integer
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(u.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    ''' <summary>The html tree of the core (017_Scheduler/html), found above the tests' folder.</summary>
    Private Shared Function HtmlTree() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do While d IsNot Nothing
            Dim h As String = Path.Combine(d, "017_Scheduler", "html")
            If File.Exists(Path.Combine(h, "devices.html")) Then Return h
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Throw New DirectoryNotFoundException("html tree")
    End Function

    Private Shared Sub CopyTree(ByVal src As String, ByVal dst As String)
        Directory.CreateDirectory(dst)
        For Each f As String In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dst, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(src)
            CopyTree(d, Path.Combine(dst, Path.GetFileName(d)))
        Next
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

    ''' <summary>A request to the core's web server: the status code, the headers and the body as bytes.</summary>
    Public Function Request(ByVal method As String, ByVal page As String, Optional ByVal form As String = Nothing) As (Status As Integer, Headers As WebHeaderCollection, Body As Byte())
        Dim r As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:" & Port.ToString & page), HttpWebRequest)
        r.Method = method
        r.KeepAlive = False
        r.AllowAutoRedirect = False
        r.Timeout = 120000
        r.ReadWriteTimeout = 120000
        r.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes("default:default")))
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
            Using ms As New MemoryStream
                resp.GetResponseStream.CopyTo(ms)
                Return (CInt(resp.StatusCode), resp.Headers, ms.ToArray)
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Sender.Dispose()
        Try
            Host.StopCore()
        Catch ex As Exception
        End Try
        ' the threads that the shutdown aborted end first
        Threading.Thread.Sleep(2000)
        Try
            AppDomain.Unload(Domain)
        Catch ex As Exception
        End Try
        Controller.Stop()
        Try
            Directory.Delete(Folder, True)
        Catch ex As Exception
        End Try
    End Sub
End Class
