Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

''' <summary>
''' The caller-id program (015_AZCallerID) against the core: the core's client API is served on a
''' loopback port (as PluginInit serves it), the call-monitor stand-in (stubs/CallMonitor) plays the
''' router, and AZCallerID, started as its own program with its settings pointing at both, sets the
''' caller-id device (code ZMC-W77) to the caller's name from the phonebook and number.
''' </summary>
<Collection("Phone")>
Public Class PhoneCallerIdTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Private Shared Function StartProgram(ByVal exe As String, ByVal args As String, ByVal folder As String) As Process
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.WorkingDirectory = folder
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Return Process.Start(psi)
    End Function

    <Fact>
    Public Sub AZCallerID_sets_the_caller_id_device_of_the_core()
        Dim root As String = PhoneFixture.RepoRoot
        Dim azBin As String = Path.Combine(root, "015_AZCallerID", "src", "bin", "Debug")
        Dim monitorExe As String = Path.Combine(root, "stubs", "CallMonitor", "bin", "Debug", "CallMonitor.exe")
        Assert.True(File.Exists(Path.Combine(azBin, "AZCallerID.exe")), "AZCallerID is not built: " & azBin)
        Assert.True(File.Exists(monitorExe), "the call monitor stand-in is not built: " & monitorExe)

        ' the core (running in this process): its client API on a loopback port, the caller-id
        ' device and the phonebook
        If Global_Lists.gInHomeSeer.Count = 0 Then Global_Lists.gInHomeSeer.Add("test")
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        If Global_Vars2.gHSPI Is Nothing Then Global_Vars2.gHSPI = New clsHSPI
        Dim hs As hsapplication = Global_Vars.hsiface
        Dim dvRef As Integer = hs.NewDeviceRef("Caller ID")
        Dim dv As DeviceClass = hs.GetDeviceByRef(dvRef)
        dv.Address(hs) = "ZMC-W77"
        SaveSettingWithFile("PHONEBOOK", "Nr0301234", "Alice Example", "phonebook.ini")
        Dim apiPort As Integer = FreePort()
        Dim api As IScsServiceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint("127.0.0.1", apiPort))
        api.AddService(Of HomeSeerAPI.IHSApplication, hsapplication)(hs)
        api.AddService(Of HomeSeerAPI.IAppCallbackAPI, clsHSPI)(Global_Vars2.gHSPI)
        api.Start()

        ' the router's call monitor
        Dim monitorPort As Integer = FreePort()
        Dim monitor As Process = StartProgram(monitorExe, monitorPort.ToString, Path.GetDirectoryName(monitorExe))
        Dim az As Process = Nothing
        Dim folder As String = Path.Combine(Path.GetTempPath(), "azcallerid_" & Process.GetCurrentProcess.Id.ToString)
        Try
            Assert.StartsWith("Call monitor on 127.0.0.1:", monitor.StandardOutput.ReadLine())

            ' the program in its own folder, with its settings pointing at both
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
            For Each f As String In Directory.GetFiles(azBin)
                File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
            Next
            Dim config As String = File.ReadAllText(Path.Combine(folder, "AZCallerID.exe.config"))
            config = config.Replace("key=""PORT"" value=""1012""", "key=""PORT"" value=""" & monitorPort.ToString & """")
            config = config.Replace("key=""HSPort"" value=""10400""", "key=""HSPort"" value=""" & apiPort.ToString & """")
            File.WriteAllText(Path.Combine(folder, "AZCallerID.exe.config"), config)
            az = StartProgram(Path.Combine(folder, "AZCallerID.exe"), "", folder)
            Dim azOut As New Text.StringBuilder
            AddHandler az.OutputDataReceived, Sub(s, e)
                                                  SyncLock azOut
                                                      azOut.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
            az.BeginOutputReadLine()

            ' a call comes in once the program listens
            Dim sent As Boolean = EngineHarness.WaitFor(Function()
                                                           monitor.StandardInput.WriteLine("RING 0301234")
                                                           monitor.StandardInput.Flush()
                                                           Return monitor.StandardOutput.ReadLine().EndsWith(" 1 client(s)")
                                                       End Function, 30)
            Assert.True(sent, "AZCallerID did not connect to the call monitor: " & azOut.ToString)
            Assert.True(EngineHarness.WaitFor(Function() dv.devString(hs) = "Alice Example" AndAlso dv.devValue(hs) = 301234, 10),
                        "the caller-id device was not set: " & dv.devString(hs) & " / " & dv.devValue(hs).ToString & vbCrLf & azOut.ToString)
        Finally
            If az IsNot Nothing AndAlso Not az.HasExited Then az.Kill()
            Try
                monitor.StandardInput.WriteLine("QUIT")
                monitor.StandardInput.Flush()
                If Not monitor.WaitForExit(5000) Then monitor.Kill()
            Catch ex As Exception
            End Try
            Try
                ' closing the program's connection runs the core's plug-in disconnect, which also
                ' unregisters its web pages: the web server is not started here
                api.Stop()
            Catch ex As Exception
            End Try
            Try
                Directory.Delete(folder, True)
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
