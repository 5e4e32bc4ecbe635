Imports System.IO
Imports Xunit

''' <summary>
''' With the Sentry on, the core starts it (HS2Sentry.exe of the program folder); it logs its start
''' and checks the web server without an error while the core runs, and the window ends it when the
''' program stops. The stand-in reboot on the PATH records any restart it would have made.
''' </summary>
<Collection("Program folder")>
Public Class SentryTests

    <Fact>
    Public Sub TheCoreStartsTheSentryWhichChecksTheWebServerAndEndsWithTheProgram()
        ProgramFolder.WriteSettings(sentry:=True)
        Dim window As Process = ProgramFolder.Run("BravoBex.exe")
        Try
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.ProgramLog().Contains("Start up complete."), 180),
                        "no end of start-up in the log:" & vbLf & ProgramFolder.ProgramLog())
            Assert.Contains("Starting the HS2 Sentry EXE", ProgramFolder.ProgramLog())
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.SentryLog().Contains("Sentry Service Started, using IP: 127.0.0.1"), 30),
                        "the Sentry did not start")
            Dim sentry As List(Of Integer) = ProgramFolder.ProcessesOf("HS2Sentry.exe", window.Id)
            Assert.Single(sentry)

            ' Several checks (every 2 s) pass: nothing but the start is logged.
            Threading.Thread.Sleep(10000)
            Assert.DoesNotContain("Error accessing web server", ProgramFolder.SentryLog())

            ' File, Exit ends the Sentry with the program.
            Assert.True(ProgramFolder.ChooseFileExit(Function() window.HasExited OrElse ProgramFolder.ProgramLog().Contains("Application shutdown at")),
                        "File, Exit could not be chosen")
            Assert.True(window.WaitForExit(120000), "the program did not end after File, Exit")
            Assert.True(ProgramFolder.WaitFor(Function() Not ProgramFolder.IsRunning(sentry(0)), 10), "the Sentry still runs")
            Assert.False(File.Exists(ProgramFolder.RebootMarker), "the Sentry asked for a restart")
        Finally
            ProgramFolder.EndStarted(window.Id)
        End Try
    End Sub

End Class
