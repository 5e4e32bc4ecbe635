Imports Xunit

''' <summary>
''' The main window starts the core, shows its log, reaches the end of start-up with the web server
''' answering and the Sentry running, and shuts the core down when it closes.
''' </summary>
<Collection("Program folder")>
Public Class WindowStartStopTests

    <Fact>
    Public Sub TheWindowStartsTheCoreAndClosingItShutsTheCoreDown()
        Dim port As Integer = ProgramFolder.WriteSettings()
        Dim started As Date = Now
        Dim window As Process = ProgramFolder.Run("LannoNor.exe")
        Try
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.ProgramLog().Contains("Start up complete."), 180),
                        "no end of start-up in the log:" & vbLf & ProgramFolder.ProgramLog())
            Assert.False(window.HasExited, "the window ended during start-up")
            Dim log As String = ProgramFolder.ProgramLog()
            Assert.Contains("Starting Now", log)
            Assert.Contains("Loading Settings", log)

            ' The web server answers on the loopback address.
            Assert.True(ProgramFolder.WebServerAnswers(port), "the web server does not answer on port " & port.ToString)

            ' The core started the Sentry, which logs its start and checks the web server.
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.ReadShared(IO.Path.Combine(ProgramFolder.Dir, "hs_sentry.log")).Contains("Sentry Service Started"), 30),
                        "the Sentry did not start")
            Assert.NotEmpty(ProgramFolder.StartedSince("HS2Sentry", started))

            ' Shut down through the core's interface: the window is told (StartShutdown), closes
            ' and shuts the core down.
            ProgramFolder.CoreInterface().ShutDown()
            Assert.True(window.WaitForExit(120000), "the window did not end after the shutdown")
            Assert.Contains("Successfully Shut Down", ProgramFolder.ProgramLog())
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.StartedSince("HS2Sentry", started).Count = 0, 10), "the Sentry still runs")
        Finally
            If Not window.HasExited Then window.Kill()
            For Each p As Process In ProgramFolder.StartedSince("HS2Sentry", started)
                Try
                    p.Kill()
                Catch ex As Exception
                End Try
            Next
        End Try
    End Sub

End Class
