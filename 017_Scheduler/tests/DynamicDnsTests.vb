Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Scheduler

''' <summary>
''' The dynamic-DNS update (SC_main.DYNDNSProc, run by its timer) against the dynamic-DNS and check-IP
''' stand-in (stubs/UpdateServer) on loopback, named by the settings gDDNSServer, gCheckIPServer and gCheckIPServer2 (the check-IP service asked
''' when the first answer holds no address).
''' An account of the maker's service is named by the licence ID: the stand-in refuses it ("badauth")
''' and the update stops until the setup is changed. A plain account of the service ("DYNDNS:" user)
''' gets the address the check-IP service reported.
''' </summary>
Public Class DynamicDnsTests

    <Fact>
    Public Sub TheNameGetsTheCurrentAddressAndALicenceAccountIsRefused()
        Dim folder As String = EngineHarness.RunFolder
        ' the program folder and settings file of the other tests are put back at the end
        Dim exePath As String = Global_Vars2.gExePath
        Dim settings As CiniFile = Global_Vars2.gSettingsINI
        Global_Vars2.gExePath = folder
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        Directory.CreateDirectory(Path.Combine(folder, "Config"))
        Dim ini As New CiniFile
        ini.INIFile = Path.Combine(folder, "Config", "settings.ini")
        Global_Vars2.gSettingsINI = ini
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Using server As New UpdateServer.UpdateServer("", port)
            server.Accounts("tester") = "secret"
            server.WanAddress = "203.0.113.25"
            server.Start()
            SaveConfigSetting("", "Settings", "gDDNSServer", "127.0.0.1:" & port.ToString)
            SaveConfigSetting("", "Settings", "gCheckIPServer", server.Url & "/checkip")
            SaveConfigSetting("", "Settings", "gCheckIPServer2", server.Url & "/checkip")
            SaveConfigSetting("", "Settings", "wsDomainName", "home.ddns-one.example")
            Dim sc As New SC_main
            Try
                ' the maker's service, by licence ID: refused, the update is suspended
                Global_Vars.LastWANIP = ""
                Global_Vars2.DYDNSConfigError = False
                SaveConfigSetting("", "Settings", "wsDomainAccountUser", "12345")
                SaveConfigSetting("", "Settings", "wsDomainAccountPass", "secret")
                sc.DYNDNSProc()
                Assert.True(Global_Vars2.DYDNSConfigError)
                Assert.False(server.Names.ContainsKey("home.ddns-one.example"))

                ' a plain account of the service
                Global_Vars2.DYDNSConfigError = False
                SaveConfigSetting("", "Settings", "wsDomainAccountUser", "DYNDNS:tester")
                sc.DYNDNSProc()
                Assert.False(Global_Vars2.DYDNSConfigError)
                Assert.Equal("203.0.113.25", server.Names("home.ddns-one.example"))
                Assert.Equal("203.0.113.25", Global_Vars.LastWANIP)
                Assert.Contains(server.Requests, Function(r) r.StartsWith("GET /nic/update?hostname=home.ddns-one.example&myip=203.0.113.25"))
            Finally
                For Each k As String In New String() {"gDDNSServer", "gCheckIPServer", "gCheckIPServer2", "wsDomainName", "wsDomainAccountUser", "wsDomainAccountPass"}
                    SaveConfigSetting("", "Settings", k, "")
                Next
                Global_Vars2.gExePath = exePath
                Global_Vars2.gSettingsINI = settings
            End Try
        End Using
    End Sub

End Class
