Imports System.IO
Imports Xunit

''' <summary>
''' The core runs as the service (TalteLix.exe under mono-service); the window started beside it
''' connects to it through the admin link instead of starting a core of its own; the service stops
''' (SIGTERM) with the core shut down.
''' </summary>
<Collection("Program folder")>
Public Class ServiceTests

    <Fact>
    Public Sub TheServiceStartsTheWindowConnectsToItAndTheServiceStops()
        Dim port As Integer = ProgramFolder.WriteSettings()
        Dim lockFile As String = Path.Combine(ProgramFolder.Dir, "TalteLix.lock")
        If File.Exists(lockFile) Then File.Delete(lockFile)
        Dim launcher As Process = ProgramFolder.Run("TalteLix.exe", "mono-service", "-l:" & lockFile & " -d:" & ProgramFolder.Dir)
        launcher.WaitForExit(30000)
        Dim servicePid As Integer = 0
        Dim window As Process = Nothing
        Try
            Assert.True(ProgramFolder.WaitFor(Function() File.Exists(lockFile) AndAlso Integer.TryParse(File.ReadAllText(lockFile).Trim, servicePid), 30), "mono-service did not start the service")
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.ProgramLog().Contains("Start up complete."), 180),
                        "no end of start-up in the service's log:" & vbLf & ProgramFolder.ProgramLog())
            Assert.Contains("(Service Mode)", ProgramFolder.ProgramLog())
            Assert.True(ProgramFolder.WebServerAnswers(port), "the service's web server does not answer")

            ' The window finds the running service and connects to its admin link.
            window = ProgramFolder.Run("BravoBex.exe")
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.ProgramLog().Contains("Remote Admin client connected"), 60),
                        "the window did not connect to the service")
            Assert.False(window.HasExited, "the window ended")
            Dim starts As Integer = ProgramFolder.ProgramLog().Split({"Starting Now"}, StringSplitOptions.None).Length - 1
            Assert.Equal(1, starts)

            ' File, Exit ends the window; the service goes on.
            Threading.Thread.Sleep(2000)
            Assert.True(ProgramFolder.ChooseFileExit(Function() window.HasExited), "File, Exit could not be chosen")
            Assert.True(window.WaitForExit(60000), "the window did not end")
            Assert.True(ProgramFolder.WebServerAnswers(port), "the service stopped with the window")

            ' Stopping the service (SIGTERM to mono-service) shuts the core down and ends the process.
            Process.Start("kill", servicePid.ToString).WaitForExit()
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.ProgramLog().Contains("Successfully Shut Down"), 120), "the core did not shut down")
            Assert.True(ProgramFolder.WaitFor(Function() Not ProgramFolder.IsRunning(servicePid), 30), "the service's process did not end")
        Finally
            ' the service of this test's lock file, also when the test stopped before reading it
            If servicePid = 0 AndAlso File.Exists(lockFile) Then Integer.TryParse(File.ReadAllText(lockFile).Trim, servicePid)
            ProgramFolder.EndStarted(launcher.Id, servicePid, If(window Is Nothing, 0, window.Id))
        End Try
    End Sub

End Class
