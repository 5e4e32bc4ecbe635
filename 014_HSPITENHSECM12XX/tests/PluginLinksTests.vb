Imports System.Collections
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Scheduler
Imports Xunit

Partial Public Class EcmCoreHost

    ''' <summary>
    ''' For a try behind the licence gate (tests only): the program's licence state in the core's
    ''' domain set to registered, or back to none.
    ''' </summary>
    Public Sub SetRegistered(ByVal registered As Boolean)
        Dim f As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static
        Dim confirmed As IDictionary = CType(GetType(clsRegister).GetField("Confirmed", f).GetValue(Nothing), IDictionary)
        CType(GetType(clsRegister).GetField("Checked", f).GetValue(Nothing), HashSet(Of String)).Add("hs4")
        If Not registered Then
            confirmed.Remove("hs4")
            Exit Sub
        End If
        Dim rt As Type = GetType(clsRegister).GetNestedType("LicenseRecord", BindingFlags.NonPublic)
        Dim rec As Object = Activator.CreateInstance(rt, True)
        rt.GetField("Mode").SetValue(rec, HomeSeerAPI.Enums.REGISTRATION_MODES.REG_REGISTERED)
        confirmed("hs4") = rec
    End Sub

    ''' <summary>The plug-in stopped and started again, as the interfaces page disables and enables it.</summary>
    Public Sub RestartPlugin()
        Global_Vars2.gHSPI.ShutdownPluginAndDisable("tenHsEcm12xx")
        Global_Vars2.gHSPI.InitSingleIOPlugin("tenHsEcm12xx")
    End Sub

    ''' <summary>
    ''' The web server's ASP.NET host made on a thread that runs no message loop while a message of a
    ''' window of that thread waits: whether the host was made, and whether the message was run.
    ''' </summary>
    Public Function MakeHostBesideAWaitingMessage() As (Made As Boolean, MessageRun As Boolean)
        Dim made As Boolean = False
        Dim run As Boolean = False
        Dim t As New Threading.Thread(Sub()
                                          Using c As New System.Windows.Forms.Control
                                              Dim h As IntPtr = c.Handle
                                              c.BeginInvoke(New Action(Sub() run = True))
                                              made = Global_Vars.gWebServer.CreateASPNETHost()
                                          End Using
                                      End Sub)
        t.Start()
        t.Join()
        Return (made, run)
    End Function

End Class

''' <summary>
''' The plug-in's links in the core's web server (behind the licence gate): a page is matched on its
''' whole path and a link opens the page of the object that registered it (the plug-in's pages and
''' the thermostat status page of the Z-Wave thermostat functions); /interfaces links the plug-in's name
''' to its config page; the plug-in keeps its devices when it starts again; the ASP.NET host is made
''' without running window messages off a message loop.
''' </summary>
<Collection("ecm core")>
Public Class PluginLinksTests

    Private ReadOnly F As EcmCoreFixture

    Public Sub New(ByVal fixture As EcmCoreFixture)
        F = fixture
    End Sub

    Private Function GetPage(ByVal page As String, Optional ByVal form As String = Nothing) As String
        F.Host.SetRegistered(True)
        Try
            Return Encoding.UTF8.GetString(F.Request(If(form Is Nothing, "GET", "POST"), page, form).Body)
        Finally
            F.Host.SetRegistered(False)
        End Try
    End Function

    <Fact>
    Public Sub APageInThePluginsFolderIsServedNotTakenForItsLink()
        Dim page As String = GetPage("/tenHsEcm12xx/Options.aspx")
        Assert.Contains("<title>", page)
        Assert.Contains("tenHsEcm12xx Options", page)
    End Sub

    <Fact>
    Public Sub ALinkOpensThePageOfTheObjectThatRegisteredIt()
        Assert.Contains("url=tenHsEcm12xx/Chart01.aspx", GetPage("/Chart01.aspx"))
    End Sub

    <Fact>
    Public Sub TheInterfacesPageLinksThePluginsNameToItsConfigPage()
        Assert.Contains("<a href=""Options.aspx"" target='_blank'>tenHsEcm12xx</a>", GetPage("/interfaces"))
    End Sub

    <Fact>
    Public Sub ThePluginKeepsItsDevicesWhenItStartsAgain()
        Dim m As EnergyMonitor.EcmSender.Monitor = F.Sender.Ecm(1)
        m.Watts2 = 4321
        F.Sender.Send(1)
        Assert.True(PluginTests.WaitFor(Function() F.Host.DeviceValue("tenHsEcm12xx Ch2 Watts") = 4321, 30))
        Dim before() As String = F.Host.DevicesOf("tenHsEcm12xx")
        F.Host.RestartPlugin()
        Assert.True(PluginTests.WaitFor(Function() F.Host.PluginsRunning.Contains("tenHsEcm12xx:"), 30))
        Assert.Equal(before, F.Host.DevicesOf("tenHsEcm12xx"))
        Assert.Equal(4321, F.Host.DeviceValue("tenHsEcm12xx Ch2 Watts"))
    End Sub

    <Fact>
    Public Sub TheAspNetHostIsMadeWithoutRunningWindowMessagesOffAMessageLoop()
        Dim r = F.Host.MakeHostBesideAWaitingMessage()
        Assert.True(r.Made)
        Assert.False(r.MessageRun)
    End Sub

    <Fact>
    Public Sub TheThermostatStatusPageListsTheThermostatAndSetsItsNode()
        Dim page As String = ""
        Assert.True(PluginTests.WaitFor(Function()
                                            page = GetPage("/ZWStat_status")
                                            Return page.Contains("LabelNumber")
                                        End Function, 120), page)
        Assert.Contains("Z-Wave Thermostat 4", page)
        Dim n As String = Regex.Match(page, "name='LabelNumber' value='(\d+)'").Groups(1).Value
        Dim node As ZWaveController.StandInNode = F.Controller.Nodes(4)
        GetPage("/ZWStat_status", "HeatSet=72&ButtonSetHeat=Set+Heat+Setpoint&LabelNumber=" & n & "&ref_page=ZWStat_status")
        Assert.True(PluginTests.WaitFor(Function() node.Setpoints(1) = 720, 10), "heat setpoint " & node.Setpoints(1).ToString)
        GetPage("/ZWStat_status", "ButtonModeCool=Cool&LabelNumber=" & n & "&ref_page=ZWStat_status")
        Assert.True(PluginTests.WaitFor(Function() node.ThermostatMode = 2, 10), "mode " & node.ThermostatMode.ToString)
    End Sub

End Class
