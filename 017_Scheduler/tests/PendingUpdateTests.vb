Imports System.IO
Imports Xunit
Imports Scheduler

''' <summary>
''' A pending update at start-up (Global_Utils.InstallPendingUpdates, called by SC_main's
''' StartUp_InstallUpdates): the package waiting in updates2 (update list selbelia.txt, the edition
''' in installing_version, the files) moves into updates2\install, the working folder the start-up
''' launches the updater in, and the updater of the program folder (selbelia.exe) is put beside it
''' as selbelias.exe, so it installs into the program folder from the package (as the updater's own
''' tests in 013_selbelia/tests run it). Nothing is launched here; nor is a package's .exe started to
''' register it where there is no COM registration.
''' </summary>
Public Class PendingUpdateTests

    <Fact>
    Public Sub ThePackageMovesIntoTheInstallFolderAndTheUpdaterIsPutInPlace()
        Dim exePath As String = Global_Vars2.gExePath
        Dim prog As String = Path.Combine(Path.GetTempPath(), "h29_pending_" & Guid.NewGuid.ToString("N"))
        Dim updates2 As String = Path.Combine(prog, "updates2")
        Dim install As String = Path.Combine(updates2, "install")
        Try
            Directory.CreateDirectory(Path.Combine(updates2, "zips"))
            File.WriteAllText(Path.Combine(prog, "selbelia.exe"), "the updater")
            File.WriteAllText(Path.Combine(updates2, "selbelia.txt"), "scripts\HouseStatus.vb,5" & vbCrLf)
            File.WriteAllText(Path.Combine(updates2, "installing_version"), "hs2")
            File.WriteAllText(Path.Combine(updates2, "HouseStatus.vb"), "' the new copy" & vbCrLf)
            ' a file of an earlier install that is not part of this package
            Directory.CreateDirectory(install)
            File.WriteAllText(Path.Combine(install, "old.vb"), "' earlier")
            Global_Vars2.gExePath = prog

            Global_Utils.InstallPendingUpdates()

            ' the package, in the updater's working folder only
            Assert.Equal("scripts\HouseStatus.vb,5" & vbCrLf, File.ReadAllText(Path.Combine(install, "selbelia.txt")))
            Assert.Equal("hs2", File.ReadAllText(Path.Combine(install, "installing_version")))
            Assert.Equal("' the new copy" & vbCrLf, File.ReadAllText(Path.Combine(install, "HouseStatus.vb")))
            Assert.False(File.Exists(Path.Combine(install, "old.vb")))
            Assert.Empty(Directory.GetFiles(updates2))
            Assert.True(Directory.Exists(Path.Combine(updates2, "zips")))
            ' the updater, in the program folder it installs into; no update list there
            Assert.Equal("the updater", File.ReadAllText(Path.Combine(prog, "selbelias.exe")))
            Assert.False(File.Exists(Path.Combine(prog, "selbelia.txt")))

            ' the next start: no update waits, the updater copy is removed and the start goes on
            Global_Utils.InstallPendingUpdates()
            Assert.False(File.Exists(Path.Combine(prog, "selbelias.exe")))
            Assert.True(File.Exists(Path.Combine(prog, "selbelia.exe")))
        Finally
            Global_Vars2.gExePath = exePath
            Try
                Directory.Delete(prog, True)
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' A package file that the install list registers (RegisterActiveX): with no regsvr32, as here,
    ''' there is no COM registration, and an .exe is not started with /regserver (under Mono that
    ''' would start the program itself). The registration reports that it did not register.
    ''' </summary>
    <Fact>
    Public Sub WithoutRegsvr32AnExeIsNotStartedToRegisterIt()
        Dim exePath As String = Global_Vars2.gExePath
        Dim prog As String = Path.Combine(Path.GetTempPath(), "h29_register_" & Guid.NewGuid.ToString("N"))
        Try
            Directory.CreateDirectory(prog)
            Dim exe As String = Path.Combine(prog, "HSPI_Probe.exe")
            File.WriteAllText(exe, "not a program")
            Global_Vars2.gExePath = prog

            Assert.False(Global_Utils.RegisterActiveX(exe, False))
            Assert.False(Global_Utils.RegisterActiveX(exe, True))
            ' LaunchApp names each launch thread after the file it starts
            SyncLock Global_Vars2.gEventThreadsLock
                For Each k As Object In Global_Vars2.gEventThreads.Keys
                    Assert.DoesNotContain("HSPI_Probe.exe", CStr(k))
                Next
            End SyncLock
        Finally
            Global_Vars2.gExePath = exePath
            Try
                Directory.Delete(prog, True)
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' A package zip written as a stream (to a stream that cannot seek, as a download or a pipe): the
    ''' size of each entry follows its data, so the entry's header gives none. The updater's unzip
    ''' still writes the whole file.
    ''' </summary>
    <Fact>
    Public Sub AZipWrittenAsAStreamIsUnzippedWhole()
        Dim prog As String = Path.Combine(Path.GetTempPath(), "h43_streamzip_" & Guid.NewGuid.ToString("N"))
        Try
            Directory.CreateDirectory(prog)
            Dim text As String = String.Join(vbCrLf, Enumerable.Range(1, 2000).Select(Function(i) "' line " & i.ToString)) & vbCrLf
            Dim zipFile As String = Path.Combine(prog, "package.zip")
            ' A CryptoStream cannot seek; the hash it computes passes the bytes through unchanged.
            Using fs As FileStream = File.Create(zipFile),
                  oneWay As New System.Security.Cryptography.CryptoStream(fs, System.Security.Cryptography.MD5.Create(), System.Security.Cryptography.CryptoStreamMode.Write),
                  zs As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(oneWay)
                zs.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry("HouseStatus.vb"))
                Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(text)
                zs.Write(bytes, 0, bytes.Length)
            End Using

            Zip.Updater_UnZipFile(zipFile, "", True, True, "")

            Assert.Equal(text, File.ReadAllText(Path.Combine(prog, "HouseStatus.vb")))
        Finally
            Try
                Directory.Delete(prog, True)
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
