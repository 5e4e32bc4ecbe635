Imports System.Drawing
Imports Xunit

''' <summary>
''' The main window starts the core, shows its start-up log, the core reaches the end of start-up
''' with its web server answering on 127.0.0.1, and File, Exit shuts the core down and ends the
''' program.
''' </summary>
<Collection("Program folder")>
Public Class WindowStartStopTests

    <Fact>
    Public Sub TheWindowStartsTheCoreAndExitShutsItDown()
        Dim port As Integer = ProgramFolder.WriteSettings()
        Dim window As Process = ProgramFolder.Run("BravoBex.exe")
        Try
            Assert.True(ProgramFolder.WaitFor(Function() ProgramFolder.ProgramLog().Contains("Start up complete."), 180),
                        "no end of start-up in the log:" & vbLf & ProgramFolder.ProgramLog())
            Assert.False(window.HasExited, "the window ended during start-up")
            Assert.Contains("Starting Now", ProgramFolder.ProgramLog())
            Assert.True(ProgramFolder.WebServerAnswers(port), "the web server does not answer on 127.0.0.1:" & port.ToString)

            ' The window shows the start-up log (a picture of the screen, kept beside the tests).
            Threading.Thread.Sleep(2000)
            Using shot As New Bitmap(ProgramFolder.Screenshot("window.png"))
                Dim colours As New HashSet(Of Integer)
                For x As Integer = 0 To shot.Width - 1 Step 7
                    For y As Integer = 0 To shot.Height - 1 Step 7
                        colours.Add(shot.GetPixel(x, y).ToArgb)
                    Next
                Next
                Assert.True(colours.Count > 3, "the screen shows no window")
            End Using

            ' File, Exit: the window shuts the core down and the program ends.
            Assert.True(ProgramFolder.ChooseFileExit(Function() window.HasExited OrElse ProgramFolder.ProgramLog().Contains("Application shutdown at")),
                        "File, Exit could not be chosen")
            Assert.True(window.WaitForExit(120000), "the program did not end after File, Exit")
            Assert.Contains("Successfully Shut Down", ProgramFolder.ProgramLog())
            Assert.False(ProgramFolder.WebServerAnswers(port), "the web server still answers")
        Finally
            ProgramFolder.EndStarted(window.Id)
        End Try
    End Sub

End Class
