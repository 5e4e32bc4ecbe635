Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' The update-list module as its host uses it, with the program's API object as hs: the list is
''' fetched through hs.GetURL from the update server (the stand-in on loopback, which the setting
''' updatesserver names) and saved as updater.txt; its header tells whether the notices and the
''' descriptions changed since the last list, and the versions of its parts are compared with the
''' installed files. The list is made of the program's own files: the core (Scheduler.dll) and the zip
''' library it ships (ICSharpCode.SharpZipLib.dll).
''' </summary>
Public Class UpdateListTests

    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    <Fact>
    Public Sub TheListIsFetchedAndItsVersionsAreCompared()
        Dim root As String = Path.Combine(Path.GetTempPath(), "updatelist_" & Guid.NewGuid.ToString("N"))
        Dim save As String = Path.Combine(root, "program")
        Directory.CreateDirectory(Path.Combine(root, "server", "updates2"))
        Directory.CreateDirectory(save)
        Dim zipVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(Path.Combine(Bin, "ICSharpCode.SharpZipLib.dll"))
        Dim coreVersion As FileVersionInfo = FileVersionInfo.GetVersionInfo(Path.Combine(Bin, "Scheduler.dll"))
        Dim newer As String = (zipVersion.FileMajorPart + 1).ToString & ".0.0.0"
        Dim same As String = coreVersion.FileMajorPart & "." & coreVersion.FileMinorPart & "." & coreVersion.FileBuildPart & "." & coreVersion.FilePrivatePart
        Dim list As String = "Updates File,2.0,,notices of today,icons 1" & vbCrLf &
            "Zip library,ICSharpCode.SharpZipLib.dll,," & newer & ",7,,,,zip.zip,4,0,the makers,zip" & vbCrLf &
            "Core,Scheduler.dll,," & same & ",7,,,,core.zip,1,0,the makers,core" & vbCrLf
        File.WriteAllText(Path.Combine(root, "server", "updates2", "updater.txt"), list)

        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' the update server of the settings, saved through the program's API into its settings file
        ' (Config beside the program)
        Directory.CreateDirectory(Path.Combine(Bin, "Config"))
        Module1.hs = New Scheduler.hsapplication
        Module1.hs.SaveINISetting("Settings", "updatesserver", "http://127.0.0.1:" & port.ToString, "settings.ini")

        Try
            Using server As New UpdateServer.UpdateServer(Path.Combine(root, "server"), port)
                server.Start()
                Module1.LastUpdatesFileLines = New String() {"Updates File,2.0,,notices of yesterday,icons 1"}
                ' (the list is asked of the stand-in only; never of the server the code names)
                Assert.Equal(server.Url, Module1.hs.GetINISetting("Settings", "updatesserver", ""))

                Assert.Equal("", Module1.GetUpdatesFile(save))

                Assert.Contains("GET /updates2/updater.txt", server.Requests)
                Assert.Equal(list, File.ReadAllText(Path.Combine(save, "updater.txt")))
                Module1.UpdatesFileLines = Split(File.ReadAllText(Path.Combine(save, "updater.txt")).TrimEnd(), vbCrLf)
                Assert.True(Module1.NeedNewNotices())
                Assert.False(Module1.NeedNewDescriptions())

                Dim needed As New List(Of String)
                For Each line As String In Module1.UpdatesFileLines.Skip(1)
                    Dim part As String() = Split(line, ",")
                    If Module1.OlderVersion(Module1.GetFileVersion(Path.Combine(Bin, part(Module1.PART_FNAME))), part(Module1.PART_VER)) Then needed.Add(part(Module1.PART_NAME))
                Next
                Assert.Equal(New String() {"Zip library"}, needed.ToArray)
            End Using
        Finally
            Module1.hs.SaveINISetting("Settings", "updatesserver", "", "settings.ini")
            Directory.Delete(root, True)
        End Try
    End Sub

End Class
