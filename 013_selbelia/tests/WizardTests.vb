Imports System.IO
Imports Xunit

''' <summary>
''' The updater/restore wizard as the program starts it: its own process (mono selbelia.exe) in the
''' display of the test run, the install folder being the program folder it runs from (there is no
''' registry here) and its working folder the update package: the update list selbelia.txt, the
''' edition being installed (installing_version), the licence text (the wizard's license.rtf) and the files. The package is
''' made of files of the project: two of the user scripts (012_VBscripts).
''' </summary>
Public Class WizardTests

    Private Shared ReadOnly TestBin As String = AppDomain.CurrentDomain.BaseDirectory
    Private Shared ReadOnly Scripts As String = Path.GetFullPath(Path.Combine(TestBin, "..", "..", "..", "..", "012_VBscripts", "src"))
    Private Shared ReadOnly Speaker As String = Path.GetFullPath(Path.Combine(TestBin, "..", "..", "..", "..", "011_Speaker", "src", "bin", "Debug", "Speaker.exe"))

    ''' <summary>A program folder: the wizard with the libraries it loads, and the program (this exe as BravoBex.exe) with an older copy of a script.</summary>
    Private Shared Function MakeProgramFolder() As String
        Dim prog As String = Path.Combine(Path.GetTempPath(), "selbelia_prog_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(prog, "scripts"))
        For Each f As String In New String() {"selbelia.exe", "selbelia.exe.config", "selbelia.Tests.exe"}
            File.Copy(Path.Combine(TestBin, f), Path.Combine(prog, f))
        Next
        For Each f As String In Directory.GetFiles(TestBin, "*.dll")
            File.Copy(f, Path.Combine(prog, Path.GetFileName(f)))
        Next
        File.Copy(Path.Combine(TestBin, "selbelia.Tests.exe"), Path.Combine(prog, "BravoBex.exe"))
        File.WriteAllText(Path.Combine(prog, "scripts", "HouseStatus.vb"), "' the installed, older copy" & vbCrLf)
        Return prog
    End Function

    ''' <summary>An update package: scripts\HouseStatus.vb (replaces the installed one) and scripts\MyScript.vb (new).</summary>
    Private Shared Function MakePackage() As String
        Dim pkg As String = Path.Combine(Path.GetTempPath(), "selbelia_pkg_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(pkg)
        File.Copy(Path.Combine(TestBin, "selbelia.exe"), Path.Combine(pkg, "selbelia.exe"))
        File.Copy(Path.Combine(Scripts, "HouseStatus.vb"), Path.Combine(pkg, "HouseStatus.vb"))
        File.Copy(Path.Combine(Scripts, "MyScript.vb"), Path.Combine(pkg, "MyScript.vb"))
        File.WriteAllText(Path.Combine(pkg, "selbelia.txt"), "scripts\HouseStatus.vb,5" & vbCrLf & "scripts\MyScript.vb,5" & vbCrLf)
        File.WriteAllText(Path.Combine(pkg, "installing_version"), "hs2")
        File.Copy(Path.Combine(TestBin, "license.rtf"), Path.Combine(pkg, "license.rtf"))
        Return pkg
    End Function

    ''' <summary>Runs exe under mono in the working folder; its output, or Nothing if it did not end within two minutes.</summary>
    Private Shared Function Run(ByVal exe As String, ByVal args As String, ByVal workDir As String, ByRef exitCode As Integer) As String
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.WorkingDirectory = workDir
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            Dim err As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync()
            Dim out As Threading.Tasks.Task(Of String) = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Return Nothing
            End If
            p.WaitForExit()
            exitCode = p.ExitCode
            Return out.Result & err.Result
        End Using
    End Function

    Private Shared Function BackupFolderOf(ByVal prog As String) As String
        Dim dirs As String() = Directory.GetDirectories(prog, "backup*")
        Return If(dirs.Length = 1, dirs(0), Nothing)
    End Function

    <Fact>
    Public Sub UpdateCopiesTheFilesKeepsABackupAndRestartsTheProgram()
        Dim prog As String = MakeProgramFolder()
        Dim pkg As String = MakePackage()
        Try
            Dim code As Integer = -1
            Dim output As String = Run(Path.Combine(prog, "selbelia.exe"), "/q", pkg, code)
            Assert.True(output IsNot Nothing, "the wizard did not end")
            Assert.Equal(0, code)

            ' the files of the list, from the package into the program folder
            Assert.Equal(File.ReadAllText(Path.Combine(Scripts, "HouseStatus.vb")), File.ReadAllText(Path.Combine(prog, "scripts", "HouseStatus.vb")))
            Assert.Equal(File.ReadAllText(Path.Combine(Scripts, "MyScript.vb")), File.ReadAllText(Path.Combine(prog, "scripts", "MyScript.vb")))
            ' the backup: the replaced file, the list as hsrestore.txt and the wizard as hsrestore.exe
            Dim backup As String = BackupFolderOf(prog)
            Assert.NotNull(backup)
            Assert.Equal("' the installed, older copy" & vbCrLf, File.ReadAllText(Path.Combine(backup, "HouseStatus.vb")))
            Assert.Equal(File.ReadAllText(Path.Combine(pkg, "selbelia.txt")), File.ReadAllText(Path.Combine(backup, "hsrestore.txt")))
            Assert.True(File.Exists(Path.Combine(backup, "hsrestore.exe")))
            Assert.Contains("Updates complete", File.ReadAllText(Path.Combine(prog, "updater.log")))
            ' unattended (/q): the program is started again
            Dim started As String = Path.Combine(prog, "bravobex.started")
            Dim waited As Integer = 0
            While Not File.Exists(started) AndAlso waited < 30000
                Threading.Thread.Sleep(200)
                waited += 200
            End While
            Assert.True(File.Exists(started), "the program was not started again")
        Finally
            Directory.Delete(prog, True)
            Directory.Delete(pkg, True)
        End Try
    End Sub

    <Fact>
    Public Sub ASpeakerUpdateWithoutTheProgramCopiesTheFilesAndKeepsABackup()
        ' the folder of the speaker client (011's output) and no main program
        Dim prog As String = MakeProgramFolder()
        File.Delete(Path.Combine(prog, "BravoBex.exe"))
        File.Copy(Speaker, Path.Combine(prog, "Speaker.exe"))
        Dim pkg As String = MakePackage()
        File.WriteAllText(Path.Combine(pkg, "installing_version"), "speaker")
        Try
            Dim code As Integer = -1
            Assert.NotNull(Run(Path.Combine(prog, "selbelia.exe"), "/q", pkg, code))
            Assert.Equal(File.ReadAllText(Path.Combine(Scripts, "MyScript.vb")), File.ReadAllText(Path.Combine(prog, "scripts", "MyScript.vb")))
            Dim backup As String = BackupFolderOf(prog)
            Assert.NotNull(backup)
            Assert.Equal("' the installed, older copy" & vbCrLf, File.ReadAllText(Path.Combine(backup, "HouseStatus.vb")))
            Assert.Contains("Updates complete", File.ReadAllText(Path.Combine(prog, "updater.log")))
        Finally
            Directory.Delete(prog, True)
            Directory.Delete(pkg, True)
        End Try
    End Sub

    <Fact>
    Public Sub RestoreFromTheBackupPutsTheOldFilesBack()
        Dim prog As String = MakeProgramFolder()
        Dim pkg As String = MakePackage()
        Try
            Dim code As Integer = -1
            Assert.NotNull(Run(Path.Combine(prog, "selbelia.exe"), "/q", pkg, code))
            Dim backup As String = BackupFolderOf(prog)
            Assert.NotNull(backup)
            Assert.NotEqual("' the installed, older copy" & vbCrLf, File.ReadAllText(Path.Combine(prog, "scripts", "HouseStatus.vb")))

            ' the restore copy, run from the backup folder: hsrestore.txt puts it in restore mode
            Dim output As String = Run(Path.Combine(backup, "hsrestore.exe"), "/q", backup, code)
            Assert.True(output IsNot Nothing, "the restore did not end")
            Assert.Equal(0, code)
            Assert.Equal("' the installed, older copy" & vbCrLf, File.ReadAllText(Path.Combine(prog, "scripts", "HouseStatus.vb")))
        Finally
            Directory.Delete(prog, True)
            Directory.Delete(pkg, True)
        End Try
    End Sub

    <Fact>
    Public Sub DecliningTheLicenceEndsTheUpdate()
        Dim prog As String = MakeProgramFolder()
        Dim pkg As String = MakePackage()
        Try
            ' interactive (no /q), with a hand at the windows that declines the licence
            Dim code As Integer = -1
            Dim output As String = Run(Path.Combine(prog, "selbelia.Tests.exe"), """" & Path.Combine(prog, "selbelia.exe") & """", pkg, code)
            Assert.True(output IsNot Nothing, "the wizard did not end")
            Assert.Equal(0, code)
            Assert.Contains("licence form: Licence agreement of the program", output)

            ' nothing was backed up or installed
            Assert.Null(BackupFolderOf(prog))
            Assert.False(File.Exists(Path.Combine(prog, "scripts", "MyScript.vb")))
            Assert.Equal("' the installed, older copy" & vbCrLf, File.ReadAllText(Path.Combine(prog, "scripts", "HouseStatus.vb")))
            Assert.False(File.Exists(Path.Combine(prog, "updater.log")))
        Finally
            Directory.Delete(prog, True)
            Directory.Delete(pkg, True)
        End Try
    End Sub

End Class
