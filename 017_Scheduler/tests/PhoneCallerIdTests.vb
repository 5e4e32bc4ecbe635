Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit
Imports Scheduler
Imports Scheduler.Classes
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service

''' <summary>
''' The caller-id program (015_AZCallerID) against the core: the core's client API is served on a
''' loopback port (as PluginInit serves it), the call-monitor stand-in (stubs/CallMonitor) plays the
''' router, and AZCallerID, started as its own program with its settings pointing at both, sets the
''' caller-id device (code ZMC-W77) to the caller's name from the phonebook and number. It also
''' survives a mobile number that does not fit an int, lookup pages without the parsing markers, a
''' caller-id device other than ZMC-W77, and a call monitor that is not there.
''' </summary>
<Collection("Phone")>
Public Class PhoneCallerIdTests

    ''' <summary>
    ''' Binding to port 0 lets the system choose a free loopback port. Stopping the listener
    ''' releases the port again, so the API, the monitor or the lookup server can bind it next.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    ''' <summary>
    ''' The exe path is quoted so a folder with spaces stays one argument to mono. UseShellExecute
    ''' must be False for the redirections, which let the test write commands to the program and
    ''' read its replies.
    ''' </summary>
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
        ' The call monitor and AZCallerID are the Debug builds under the repository root, and each
        ' assert fails with the missing path if a build is absent.
        Dim root As String = PhoneFixture.RepoRoot
        Dim azBin As String = Path.Combine(root, "015_AZCallerID", "src", "bin", "Debug")
        Dim monitorExe As String = Path.Combine(root, "stubs", "CallMonitor", "bin", "Debug", "CallMonitor.exe")
        Assert.True(File.Exists(Path.Combine(azBin, "AZCallerID.exe")), "AZCallerID is not built: " & azBin)
        Assert.True(File.Exists(monitorExe), "the call monitor stand-in is not built: " & monitorExe)

        ' the core (running in this process): its client API on a loopback port, the caller-id
        ' device and the phonebook
        If Global_Lists.gInHomeSeer.Count = 0 Then Global_Lists.gInHomeSeer.Add("test")
        ' Each core object is created only when absent, so an instance another test already made
        ' is reused rather than replaced.
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        If Global_Vars2.gHSPI Is Nothing Then Global_Vars2.gHSPI = New clsHSPI
        Dim hs As hsapplication = Global_Vars.hsiface
        ' The new device gets the address ZMC-W77, which is the code the program looks for when it
        ' sets the caller-id device.
        Dim dvRef As Integer = hs.NewDeviceRef("Caller ID")
        Dim dv As DeviceClass = hs.GetDeviceByRef(dvRef)
        dv.Address(hs) = "ZMC-W77"
        ' The phonebook key is "Nr" followed by the number rung, so RING 0301234 resolves to
        ' "Alice Example".
        SaveSettingWithFile("PHONEBOOK", "Nr0301234", "Alice Example", "phonebook.ini")
        Dim apiPort As Integer = FreePort()
        ' hs is registered as the IHSApplication service and gHSPI as the IAppCallbackAPI service,
        ' both on the loopback endpoint. This is the endpoint the program's HSPort setting is
        ' rewritten to.
        Dim api As IScsServiceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint("127.0.0.1", apiPort))
        api.AddService(Of HomeSeerAPI.IHSApplication, hsapplication)(hs)
        api.AddService(Of HomeSeerAPI.IAppCallbackAPI, clsHSPI)(Global_Vars2.gHSPI)
        api.Start()

        ' the router's call monitor
        Dim monitorPort As Integer = FreePort()
        ' The monitor takes its listening port as its only argument.
        Dim monitor As Process = StartProgram(monitorExe, monitorPort.ToString, Path.GetDirectoryName(monitorExe))
        Dim az As Process = Nothing
        ' The folder name carries the process id, so separate test runs do not share a copy. Any
        ' copy left by an earlier run with the same id is deleted first.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "azcallerid_" & Process.GetCurrentProcess.Id.ToString)
        Try
            ' Reading the monitor's first output line blocks until it announces that it listens,
            ' so the program is only started against a ready monitor.
            Assert.StartsWith("Call monitor on 127.0.0.1:", monitor.StandardOutput.ReadLine())

            ' the program in its own folder, with its settings pointing at both
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            Directory.CreateDirectory(folder)
            For Each f As String In Directory.GetFiles(azBin)
                File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
            Next
            Dim config As String = File.ReadAllText(Path.Combine(folder, "AZCallerID.exe.config"))
            ' These replacements only match the config's PORT value 1012 and HSPort value 10400
            ' exactly as written there, swapping in the ports chosen above.
            config = config.Replace("key=""PORT"" value=""1012""", "key=""PORT"" value=""" & monitorPort.ToString & """")
            config = config.Replace("key=""HSPort"" value=""10400""", "key=""HSPort"" value=""" & apiPort.ToString & """")
            File.WriteAllText(Path.Combine(folder, "AZCallerID.exe.config"), config)
            az = StartProgram(Path.Combine(folder, "AZCallerID.exe"), "", folder)
            Dim azOut As New Text.StringBuilder
            ' The handler runs on a thread-pool thread, hence the lock. The collected text only
            ' feeds the failure messages.
            AddHandler az.OutputDataReceived, Sub(s, e)
                                                  SyncLock azOut
                                                      azOut.AppendLine(e.Data)
                                                  End SyncLock
                                              End Sub
            az.BeginOutputReadLine()

            ' a call comes in once the program listens
            Dim sent As Boolean = EngineHarness.WaitFor(Function()
                                                           ' Each attempt sends a call and reads the monitor's
                                                           ' reply. An attempt succeeds once the reply ends in
                                                           ' " 1 client(s)", meaning the program had connected
                                                           ' when the call went out; calls sent before that
                                                           ' reach no client and are retried.
                                                           monitor.StandardInput.WriteLine("RING 0301234")
                                                           monitor.StandardInput.Flush()
                                                           Return monitor.StandardOutput.ReadLine().EndsWith(" 1 client(s)")
                                                       End Function, 30)
            Assert.True(sent, "AZCallerID did not connect to the call monitor: " & azOut.ToString)
            ' The device value is the number as an integer, so 0301234 loses its leading zero and
            ' becomes 301234.
            Assert.True(EngineHarness.WaitFor(Function() dv.devString(hs) = "Alice Example" AndAlso dv.devValue(hs) = 301234, 10),
                        "the caller-id device was not set: " & dv.devString(hs) & " / " & dv.devValue(hs).ToString & vbCrLf & azOut.ToString)
        Finally
            If az IsNot Nothing AndAlso Not az.HasExited Then az.Kill()
            Try
                ' QUIT asks the monitor to end. It is killed if it has not exited within 5000 ms,
                ' and errors are ignored because it may already be gone.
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

    ''' <summary>The core's client API on a loopback port.</summary>
    Private Shared Function StartApi(ByVal port As Integer) As IScsServiceApplication
        ' This sets up the same core objects and API services as the first test, returning the
        ' running service so the caller can stop it.
        If Global_Lists.gInHomeSeer.Count = 0 Then Global_Lists.gInHomeSeer.Add("test")
        If Global_Vars.hsiface Is Nothing Then Global_Vars.hsiface = New hsapplication
        If Global_Vars2.gHSPI Is Nothing Then Global_Vars2.gHSPI = New clsHSPI
        Dim api As IScsServiceApplication = ScsServiceBuilder.CreateService(New ScsTcpEndPoint("127.0.0.1", port))
        api.AddService(Of HomeSeerAPI.IHSApplication, hsapplication)(Global_Vars.hsiface)
        api.AddService(Of HomeSeerAPI.IAppCallbackAPI, clsHSPI)(Global_Vars2.gHSPI)
        api.Start()
        Return api
    End Function

    ''' <summary>A copy of the built program in its own folder, its settings changed by the pairs (key, value).</summary>
    Private Shared Function CopyProgram(ByVal name As String, ByVal ParamArray settings As String()) As String
        Dim azBin As String = Path.Combine(PhoneFixture.RepoRoot, "015_AZCallerID", "src", "bin", "Debug")
        Assert.True(File.Exists(Path.Combine(azBin, "AZCallerID.exe")), "AZCallerID is not built: " & azBin)
        Dim folder As String = Path.Combine(Path.GetTempPath(), name & "_" & Process.GetCurrentProcess.Id.ToString)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        For Each f As String In Directory.GetFiles(azBin)
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        Dim configFile As String = Path.Combine(folder, "AZCallerID.exe.config")
        Dim config As String = File.ReadAllText(configFile)
        ' Settings are read as (key, value) pairs. With an odd count the last key has no value and
        ' is skipped. For each pair the text from the end of key="X" value=" up to the next quote
        ' is replaced, so with ("PORT", "5000") the text value="1012" becomes value="5000". A key
        ' that is not in the config fails the assert.
        For i As Integer = 0 To settings.Length - 2 Step 2
            Dim at As Integer = config.IndexOf("key=""" & settings(i) & """ value=""")
            Assert.True(at >= 0, "no setting " & settings(i))
            Dim valueAt As Integer = at + ("key=""" & settings(i) & """ value=""").Length
            config = config.Substring(0, valueAt) & settings(i + 1) & config.Substring(config.IndexOf("""", valueAt))
        Next
        File.WriteAllText(configFile, config)
        Return folder
    End Function

    ''' <summary>
    ''' The returned builder keeps filling asynchronously as the process writes lines.
    ''' </summary>
    Private Shared Function Collect(ByVal p As Process) As StringBuilder
        Dim output As New StringBuilder
        AddHandler p.OutputDataReceived, Sub(s, e)
                                             SyncLock output
                                                 output.AppendLine(e.Data)
                                             End SyncLock
                                         End Sub
        p.BeginOutputReadLine()
        Return output
    End Function

    <Fact>
    Public Sub AZCallerID_shows_mobile_and_unresolved_callers_on_its_configured_device_and_keeps_listening()
        Dim monitorExe As String = Path.Combine(PhoneFixture.RepoRoot, "stubs", "CallMonitor", "bin", "Debug", "CallMonitor.exe")
        Assert.True(File.Exists(monitorExe), "the call monitor stand-in is not built: " & monitorExe)

        ' the caller-id device is ZMC-W78 here (setting PhoneDeviceID); the phonebook knows a mobile
        ' number with eleven digits and a short number
        Dim apiPort As Integer = FreePort()
        Dim api As IScsServiceApplication = StartApi(apiPort)
        Dim hs As hsapplication = Global_Vars.hsiface
        ' The test sets PhoneDeviceID to W78 when it copies the program, pairing it with this
        ' device's address ZMC-W78.
        Dim dv As DeviceClass = hs.GetDeviceByRef(hs.NewDeviceRef("Caller ID 2"))
        dv.Address(hs) = "ZMC-W78"
        ' As an integer, 06123456789 is 6123456789, which exceeds Int32.MaxValue (2147483647).
        SaveSettingWithFile("PHONEBOOK", "Nr06123456789", "Bob Mobile", "phonebook.ini")
        SaveSettingWithFile("PHONEBOOK", "Nr0301234", "Alice Example", "phonebook.ini")

        ' the number lookup: the page of 0409999 lacks the start marker, that of 0408888 the end marker
        Dim lookupPort As Integer = FreePort()
        Dim lookup As New HttpListener
        lookup.Prefixes.Add("http://127.0.0.1:" & lookupPort.ToString & "/")
        lookup.Start()
        ' Every request gets the default page unless its number query value is 0408888, whose page
        ' stops inside an element. The loop ends when lookup.Close in Finally makes GetContext
        ' throw, which is caught. The thread is a background thread, so it cannot keep the test
        ' process alive.
        Dim lookupThread As New Threading.Thread(Sub()
                                                     Try
                                                         Do
                                                             Dim ctx As HttpListenerContext = lookup.GetContext()
                                                             Dim page As String = "<html><body><!--caller--><div>no name here</div></body></html>"
                                                             If ctx.Request.QueryString("number") = "0408888" Then page = "<html><body><!--caller--><span class=""name"">Carol"
                                                             Dim data As Byte() = Encoding.ASCII.GetBytes(page)
                                                             ' The length is set before writing so the response
                                                             ' is sent with a fixed Content-Length.
                                                             ctx.Response.ContentLength64 = data.Length
                                                             ctx.Response.OutputStream.Write(data, 0, data.Length)
                                                             ctx.Response.Close()
                                                         Loop
                                                     Catch ex As Exception
                                                     End Try
                                                 End Sub)
        lookupThread.IsBackground = True
        lookupThread.Start()

        Dim monitorPort As Integer = FreePort()
        Dim monitor As Process = StartProgram(monitorExe, monitorPort.ToString, Path.GetDirectoryName(monitorExe))
        Dim az As Process = Nothing
        ' The URLNumberChecker setting ends in "number=", so the program's lookup request carries
        ' the rung number in the number query parameter that the lookup thread reads.
        Dim folder As String = CopyProgram("azcallerid_mend", "PhoneDeviceID", "W78", "HSPort", apiPort.ToString,
                                           "PORT", monitorPort.ToString, "URLNumberChecker", "http://127.0.0.1:" & lookupPort.ToString & "/lookup?number=")
        Try
            Assert.StartsWith("Call monitor on 127.0.0.1:", monitor.StandardOutput.ReadLine())
            az = StartProgram(Path.Combine(folder, "AZCallerID.exe"), "", folder)
            Dim azOut As StringBuilder = Collect(az)
            ' A single call attempt is reported true only when the monitor replies that one client
            ' received it.
            Dim ring = Function(number As String) As Boolean
                           monitor.StandardInput.WriteLine("RING " & number)
                           monitor.StandardInput.Flush()
                           Return monitor.StandardOutput.ReadLine().EndsWith(" 1 client(s)")
                       End Function
            ' This polls the device until both its string and its value match.
            Dim shows = Function(name As String, value As Integer) As Boolean
                            Return EngineHarness.WaitFor(Function() dv.devString(hs) = name AndAlso dv.devValue(hs) = value, 10)
                        End Function

            ' Only the first call is retried until the program connects. The later calls are sent
            ' once, because the connection is already up by then.
            Assert.True(EngineHarness.WaitFor(Function() ring("0301234"), 30), "AZCallerID did not connect to the call monitor: " & azOut.ToString)
            Assert.True(shows("Alice Example", 301234), "the configured caller-id device was not set: " & dv.devString(hs) & vbCrLf & azOut.ToString)

            ' a mobile number does not fit the device value (0), its name is still shown
            Assert.True(ring("06123456789"))
            ' Expected here: the name is still shown while the device value is 0.
            Assert.True(shows("Bob Mobile", 0), "the mobile caller was not shown: " & dv.devString(hs) & " / " & dv.devValue(hs).ToString & vbCrLf & azOut.ToString)

            ' lookup pages without the markers leave the caller unknown
            Assert.True(ring("0409999"))
            ' The unresolved number still sets the value, with the leading zero dropped: 0409999
            ' gives 409999.
            Assert.True(shows("Unknown", 409999), "a page without the start marker: " & dv.devString(hs) & " / " & dv.devValue(hs).ToString & vbCrLf & azOut.ToString)
            Assert.True(ring("0408888"))
            Assert.True(shows("Unknown", 408888), "a page without the end marker: " & dv.devString(hs) & " / " & dv.devValue(hs).ToString & vbCrLf & azOut.ToString)

            ' The program must still be running after the oversized number and both unresolved
            ' lookups.
            Assert.False(az.HasExited, "AZCallerID ended: " & azOut.ToString)

            ' the router closes the call monitor: the program reports the drop with exit code 3
            monitor.StandardInput.WriteLine("QUIT")
            monitor.StandardInput.Flush()
            ' The program is given up to 15000 ms to notice the closed monitor, and it must then
            ' exit with code 3.
            Assert.True(az.WaitForExit(15000), "AZCallerID did not notice the closed call monitor: " & azOut.ToString)
            Assert.Equal(3, az.ExitCode)
        Finally
            ' The monitor may already have quit from the test body; the Try absorbs a write to its
            ' closed input.
            If az IsNot Nothing AndAlso Not az.HasExited Then az.Kill()
            Try
                monitor.StandardInput.WriteLine("QUIT")
                monitor.StandardInput.Flush()
                If Not monitor.WaitForExit(5000) Then monitor.Kill()
            Catch ex As Exception
            End Try
            Try
                ' Closing the listener also ends the lookup thread's loop.
                lookup.Close()
            Catch ex As Exception
            End Try
            Try
                api.Stop()
            Catch ex As Exception
            End Try
            Try
                Directory.Delete(folder, True)
            Catch ex As Exception
            End Try
        End Try
    End Sub

    <Fact>
    Public Sub AZCallerID_reports_an_unreachable_call_monitor_with_exit_code_2()
        Dim apiPort As Integer = FreePort()
        Dim api As IScsServiceApplication = StartApi(apiPort)
        ' The PORT setting is a fresh free port with nothing listening on it, so the program's
        ' connection to the call monitor fails.
        Dim folder As String = CopyProgram("azcallerid_nomonitor", "HSPort", apiPort.ToString, "PORT", FreePort().ToString)
        Dim az As Process = Nothing
        Try
            az = StartProgram(Path.Combine(folder, "AZCallerID.exe"), "", folder)
            Dim azOut As StringBuilder = Collect(az)
            Assert.True(az.WaitForExit(30000), "AZCallerID did not end")
            ' After the timed wait succeeds, the parameterless WaitForExit also waits for the
            ' redirected asynchronous output to finish, so azOut is complete before it is checked.
            az.WaitForExit()
            ' On failure the message includes the program's standard error as well as its
            ' collected output.
            Assert.True(az.ExitCode = 2, "exit code " & az.ExitCode.ToString & ": " & azOut.ToString & az.StandardError.ReadToEnd())
            ' The program's output must contain "Can not connect to" when it cannot reach the
            ' monitor.
            Assert.Contains("Can not connect to", azOut.ToString)
        Finally
            If az IsNot Nothing AndAlso Not az.HasExited Then az.Kill()
            Try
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
