Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' The same class as SentrySettingsTests (both write Config/settings.ini), so their tests do not run at the same time.
Partial Public Class SentrySettingsTests

    ''' <summary>
    ''' After its error count the Sentry restarts the machine. A stand-in "reboot" first on the PATH
    ''' records the call, so the test itself can never restart the machine.
    ''' </summary>
    <Fact>
    Public Sub FailedChecksEndInARestartOfTheMachine()
        Dim fakeDir As String = Path.Combine(Path.GetTempPath(), "sentry_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(fakeDir)
        Dim marker As String = Path.Combine(fakeDir, "reboot_was_called")
        Dim fake As String = Path.Combine(fakeDir, "reboot")
        File.WriteAllText(fake, "#!/bin/sh" & vbLf & "touch '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x '" & fake & "'").WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", fakeDir & Path.PathSeparator & oldPath)
        Try
            ' A loopback port nobody listens on: every check fails.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()

            Directory.CreateDirectory(ConfigDir)
            File.WriteAllText(Path.Combine(ConfigDir, "settings.ini"),
                              "[Settings]" & vbCrLf & "SentryIP=127.0.0.1" & vbCrLf & "gWebSvrPort=" & port.ToString & vbCrLf & "SentryErrorCount=1" & vbCrLf)
            Dim logFile As String = Path.Combine(Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory), "hs_sentry.log")
            If File.Exists(logFile) Then File.Delete(logFile)

            Dim sn As New Sentry()
            sn.Init()
            sn.CheckFromTimer()
            sn.CheckFromTimer()
            Threading.Thread.Sleep(500)

            Dim log As String = File.ReadAllText(logFile)
            Assert.Contains("Error accessing web server", log)
            Assert.Contains("shutting down system and re-starting", log)
            Assert.True(File.Exists(marker), "the Sentry did not call reboot")
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Directory.Delete(fakeDir, True)
        End Try
    End Sub

End Class
