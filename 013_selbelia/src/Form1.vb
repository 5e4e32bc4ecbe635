' Runs a file-based updater or restorer entirely inside the form's Load handler, driven by a
' control file of "relative path,code" lines read from the working directory. It picks update or
' restore mode, checks editions, waits for the product's processes to exit, backs up each listed
' file into a versioned folder together with a restore package, and copies every file into the
' install directory. It then registers files according to their code with the runtime's regasm,
' regsvr32 or the executable's own switches. WaitForButton and the Next click handler share a
' flag, so the long Load routine can pause for the user while DoEvents keeps the window
' responsive. Every exit point uses End, which terminates the process at once.
Imports System.IO

Public Class Form1

    Public Sub New()
        MyBase.New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Product editions compared between the installed copy, judged by license file, and the
    ''' package, judged by the installing_version file; the member names are what the info label
    ''' shows.
    ''' </summary>
    Private Enum versions
        HS2 = 1
        PRO = 2
        PRO100 = 3
        HOMETROLLER = 4
        SPEAKER = 5
    End Enum

    ''' <summary>
    ''' False when /q is on the command line; it chooses between prompts and button waits on one
    ''' side and timed pauses plus a final relaunch on the other.
    ''' </summary>
    Dim InterActive As Boolean = False
    ''' <summary>
    ''' Set by ButtonNext_Click and cleared by WaitForButton on entry, so only clicks made after a
    ''' wait begins release it.
    ''' </summary>
    Dim ButtonNextPressed As Boolean = False
    ''' <summary>
    ''' Set when the install directory holds the speaker executable but not the main one; it only
    ''' changes the wording of the status label.
    ''' </summary>
    Dim UpdatingSpeaker As Boolean = False

    ''' <summary>
    ''' Runs the default Form1 instance; all real work then happens inside its Load event.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(Form1)
    End Sub

    ''' <summary>
    ''' End terminates the process immediately, even while Load is pumping events inside a loop, so
    ''' a click can stop a run between two file copies.
    ''' </summary>
    Private Sub ButtonExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonExit.Click
        End
    End Sub

    ''' <summary>
    ''' Performs the whole run synchronously and never returns normally; the Show, Refresh and
    ''' DoEvents calls keep the window painted and clickable while it works.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim HSPath As String
        Dim backupdir As String
        Dim temp As String
        Dim cp() As String
        Dim op As Integer
        Dim cnt As Integer
        Dim f As String
        Dim s As String
        Dim hsnew As String
        Dim UpdateVersion As String
        Dim BackUpControlFile As Boolean = False
        Dim UpdateControlFile As String
        Dim PresentVer As versions
        Dim InstallVer As versions
        Dim slash As Integer
        Dim logfile As String
        Dim files() As String

        ' Runtime directory, searched later for regasm.exe and ngen.
        temp = GetFrameWorkPath()

        HSPath = ""

        UpdateVersion = ""
        UpdateControlFile = ""
        ' An empty reported install path falls back to the program folder.
        HSPath = HsUtilities.GetHSInstallPath()
        If HSPath = "" Then HSPath = HsUtilities.ProgramFolder()


        Try
            ' Optional banner image; a missing or unreadable bitmap is ignored.
            PictureBox.BackgroundImage = New System.Drawing.Bitmap(Environment.CurrentDirectory & "\graphic.bmp")
        Catch ex As Exception

        End Try
        ' Defaults, so an unrecognised installing_version text or the absence of every license
        ' file both read as the first edition.
        InstallVer = versions.HS2
        PresentVer = versions.HS2

        Try
            ' A read failure leaves the string empty, which then falls through to the restore
            ' check below.
            UpdateControlFile = HsUtilities.GetFile(Environment.CurrentDirectory & "\selbelia.txt")
        Catch ex As Exception
        End Try

        ' selbelia.txt means update mode. Only when it is missing or empty does hsrestore.txt
        ' switch this run into restore mode.
        If UpdateControlFile = "" Then
            UpdateControlFile = HsUtilities.GetFile(Environment.CurrentDirectory & "\hsrestore.txt")
            ' Restore mode reuses the same line format; the backup step of an earlier update
            ' writes this file.
            BackUpControlFile = True
            If UpdateControlFile = "" Then
                MsgBox("Unable to open control file selbelia.txt or hsrestore.txt")
                End
            End If
        End If

        If BackUpControlFile = False Then
            ' Read in update mode only. Text is trimmed before matching; any other text leaves
            ' InstallVer at its default. Some editions also rewrite the product name in the title
            ' label.
            Select Case My.Computer.FileSystem.ReadAllText(Environment.CurrentDirectory & "\installing_version").Trim()
                Case "hs2"
                    InstallVer = versions.HS2
                Case "pro"
                    InstallVer = versions.PRO
                    LblTitle.Text = Replace(LblTitle.Text, "BravoBex 2", "BravoBex HSPRO")
                Case "pro100"
                    InstallVer = versions.PRO100
                    LblTitle.Text = Replace(LblTitle.Text, "BravoBex 2", "BravoBex PR100")
                Case "hometroller"
                    InstallVer = versions.HOMETROLLER
                    LblTitle.Text = Replace(LblTitle.Text, "BravoBex 2", "HomeTroller")
                Case "speaker"
                    InstallVer = versions.SPEAKER
            End Select

            ' The installed edition follows the first license file found in this order; the pro
            ' license maps to PRO100 only on an embedded OS.
            If File.Exists(HSPath & "\config\hometroller.lf") Then
                PresentVer = versions.HOMETROLLER
            ElseIf File.Exists(HSPath & "\config\hslicensepro.lf") Then
                If IsEmbeddedOS() Then
                    PresentVer = versions.PRO100
                Else
                    PresentVer = versions.PRO
                End If
            ElseIf File.Exists(HSPath & "\config\hslicense.lf") Then
                PresentVer = versions.HS2
            End If

            LblInfo.Text = "Installed version: " & PresentVer.ToString & vbCrLf & "Installing version: " & InstallVer.ToString()
        End If

        ' Shows the form from inside Load so the status text stays visible during the blocking
        ' steps below.
        Me.Show()
        Me.Refresh()

        Application.DoEvents()
        Application.DoEvents()

        If BackUpControlFile = False Then
            ' Differing editions prompt the user, except when the package installs the speaker; No
            ' ends the program. Restore mode skips this because no editions were read.
            If (PresentVer <> InstallVer) And (InstallVer <> versions.SPEAKER) Then
                If MsgBox("This is not the correct updater for your BravoBex installation. If you are upgrading an installation from HS2 or HomeTroller to HSPRO, then you may continue. Continue?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                    End
                End If
            End If
        End If

        ' "/q" anywhere on the command line selects unattended mode. It hides Next, skips the
        ' license dialog and relaunches BravoBex.exe at the end.
        If InStr(Command(), "/q") <> 0 Then
            InterActive = False
            ButtonNext.Visible = False
        Else
            InterActive = True
            ButtonNext.Visible = True
        End If

        ' Stops the sentry process only when its executable lives in this install directory. Kill
        ' does not wait for the process to exit.
        If IsRunning("HS2Sentry") And File.Exists(HSPath & "\HS2Sentry.exe") Then KillProcess("HS2Sentry")

        Label1.Text = "Waiting for BravoBex and Speaker to shut down..."
        Me.Refresh()

        If InterActive Then
            ButtonNext.Enabled = False
            If IsRunning("BravoBex") Then
                MsgBox("BravoBex.exe is still running, please close to continue")
                ' Polls every 10 ms while pumping messages, with no timeout. IsRunning ignores
                ' case, so the lowercase spelling finds the same process.
                Do
                    If Not IsRunning("bravobex") Then Exit Do
                    Threading.Thread.Sleep(10)
                    Application.DoEvents()
                Loop
            End If
            If IsRunning("Speaker") Then
                MsgBox("Speaker.exe is still running, please close to continue")
                Do
                    If Not IsRunning("Speaker") Then Exit Do
                    Threading.Thread.Sleep(10)
                    Application.DoEvents()
                Loop
            End If
            If IsRunning("TalteLix") Then
                MsgBox("TalteLix.exe is still running. You must stop the BravoBex Service before continuing.")
                Do
                    If Not IsRunning("TalteLix") Then Exit Do
                    Threading.Thread.Sleep(10)
                    Application.DoEvents()
                Loop
            End If
            ' Shown in interactive runs of both modes, before Next is enabled again.
            MsgBox("If you are updating from BravoBex version 2.3.*.* to BravoBex version 2.4, you need to rescan your Z-Wave devices. Do this from the Z-Wave manage page.")
            ButtonNext.Enabled = True
        Else
            ' Unattended mode waits only for bravobex, not Speaker or the service, and has no time
            ' limit.
            Do
                If Not IsRunning("bravobex") Then Exit Do
                Threading.Thread.Sleep(10)
                Application.DoEvents()
            Loop
        End If

        If Not BackUpControlFile Then
            If InterActive = True Then
                ' The license dialog is modal and shown only for interactive updates; its result
                ' is not checked.
                Dim f2 As New LicenseForm
                f2.ShowDialog(Me)
            End If

        End If

        ' The control text is split into lines; each pass below skips empty lines, including a
        ' trailing one.
        cp = Split(UpdateControlFile, vbCrLf)

        If Not BackUpControlFile Then  'if not restore, then check to see if speaker is being updated or HS2
            ' Without BravoBex.exe, the presence of Speaker.exe turns this into a Speaker update.
            ' Finding neither ends the program.
            If Not File.Exists(HSPath & "\BravoBex.exe") Then
                If Not File.Exists(HSPath & "\Speaker.exe") Then
                    Label1.Text = "Cannot find BravoBex.exe or Speaker.exe, is either installed?"
                    Me.Refresh()
                    If InterActive Then
                        WaitForButton()
                    Else
                        ' Unattended runs keep the message on screen for three seconds before
                        ' ending.
                        Threading.Thread.Sleep(3000)
                    End If
                    End
                Else
                    UpdatingSpeaker = True
                End If

            End If
        End If

        ' Strips one trailing backslash so paths built as HSPath & "\" & f get a single separator.
        If HSPath.EndsWith("\") Then
            HSPath = Mid(HSPath, 1, HSPath.Length - 1)
        End If

        If UpdatingSpeaker = True Then
            s = "BravoBex Speaker"
        Else
            s = "BravoBex"
        End If

        ' The version shown comes from the main executable in the package directory, even when the
        ' speaker is being updated.
        UpdateVersion = HsUtilities.GetFileVersion(Environment.CurrentDirectory & "\BravoBex.exe")

        If InterActive Then
            If BackUpControlFile Then
                Label1.Text = s & " is installed in: " & HSPath & vbCrLf & "Restoring Files" & vbCrLf & "Click Abort to cancel or Next to continue. Your current version will be backed up."
            Else
                Label1.Text = s & " is installed in: " & HSPath & vbCrLf & "Applying Update " & UpdateVersion & vbCrLf & "Click Abort to cancel or Next to continue. Your current version will be backed up."
            End If
            WaitForButton()
        Else
            Label1.Text = s & " is installed in: " & HSPath & vbCrLf & "Applying update " & UpdateVersion & vbCrLf & "Your current version will be backed up."
        End If
        Me.Refresh()
        Application.DoEvents()

        If Not Directory.Exists(HSPath & "\docs") Then Directory.CreateDirectory(HSPath & "\docs")
        ' Backup runs only in update mode and never on an embedded OS; restore runs overwrite
        ' files without keeping copies.
        If Not BackUpControlFile And Not IsEmbeddedOS() Then
            hsnew = HsUtilities.GetFileVersion(HSPath & "\BravoBex.exe")
            If hsnew = "" Then hsnew = HsUtilities.GetFileVersion(HSPath & "\Speaker.exe")

            backupdir = HSPath & "\backup" & hsnew
            Try
                ' Failures, such as a folder that already exists, are ignored; the existence test
                ' below decides.
                MkDir(backupdir)
            Catch ex As Exception

            End Try

            If Not Directory.Exists(backupdir) Then
                MsgBox("Unable to create backup directory, file system full or read-only?")
                If InterActive Then
                    WaitForButton()
                End If
                End
            End If

            ' This pass also validates the format: every non-empty line needs a comma and an
            ' integer second field, otherwise the program ends before any installed file is
            ' replaced.
            For op = 0 To UBound(cp)
                If cp(op) <> "" Then
                    Try
                        files = Split(cp(op), ",")
                        f = files(0)
                        cnt = CInt(files(1))
                        Label1.Text = "Backing up file " & f
                        Me.Refresh()
                        Application.DoEvents()
                    Catch ex As Exception
                        MsgBox("Error in selbelia.txt file format: " & ex.Message)
                        End
                    End Try
                    Try
                        ' Backups are flattened to bare names: for bin\x.dll, slash is 4 and s is
                        ' x.dll. Copy failures, e.g. for a file new in this update, are ignored.
                        slash = InStrRev(f, "\")
                        s = Mid(f, slash + 1)
                        FileCopy(HSPath & "\" & f, backupdir & "\" & s)
                    Catch ex As Exception
                    End Try
                    ' Clears read-only so the install pass can overwrite the file.
                    HsUtilities.SetNotReadonly(HSPath & "\" & f)
                End If
            Next

            Try
                ' Copying the control file as hsrestore.txt next to hsrestore.exe makes the backup
                ' directory a restore package. Run from there, selbelia.txt is absent, so the
                ' fallback below switches to restore mode and copies each file back by its bare
                ' name.
                FileCopy(Environment.CurrentDirectory & "\selbelia.txt", backupdir & "\hsrestore.txt")
                ' This copies the running updater, so the backup folder can be run on its own
                ' later.
                FileCopy(Environment.CurrentDirectory & "\selbelia.exe", backupdir & "\hsrestore.exe")
            Catch ex As Exception
                MsgBox("Error copying backup files, you may continue, but a later restore may fail." & ex.Message)
            End Try
        End If

        Label1.Text = "Installing files..."
        ButtonNext.Enabled = False

        Me.Refresh()
        Application.DoEvents()

        Threading.Thread.Sleep(500)

        ' The log lives in the install directory and is only appended to, with a timestamp per
        ' phase.
        logfile = HSPath & "\updater.log"
        HsUtilities.AppendToFile(logfile, vbCrLf & "Start update, copying files " & Now() & vbCrLf)


        ' Install pass: each file is copied by bare name from the package directory to its
        ' relative path under HSPath. Val turns a non-numeric code into 0, which acts as a plain
        ' copy.
        For op = 0 To UBound(cp)
            If cp(op) <> "" Then

                files = Split(cp(op), ",")

                f = files(0)
                cnt = CInt(Val(files(1)))
                Label1.Text = "Installing file " & f
                Me.Refresh()
                Application.DoEvents()

                slash = InStrRev(f, "\")
                s = Mid(f, slash + 1)
                Try
                    HsUtilities.AppendToFile(logfile, vbCrLf & HSPath & "\" & f)
                Catch ex As Exception
                End Try
                Try
                    Dim ptapos As String
                    ptapos = HSPath & "\" & f
                    ' Parent directory of the target; for a top-level file it is HSPath itself.
                    ' CreateDirectory builds every missing level.
                    ptapos = ptapos.Substring(0, ptapos.LastIndexOf("\"))
                    Directory.CreateDirectory(ptapos)
                Catch ex As Exception
                    MsgBox("Error creating directories: " & ex.Message)
                End Try

                Try
                    HsUtilities.SetNotReadonly(HSPath & "\" & f)
                    ' Code 4 installs only when no file exists there yet, keeping an existing one;
                    ' all other codes overwrite.
                    If cnt = 4 Then
                        If File.Exists(HSPath & "\" & f) = False Then
                            FileCopy(Environment.CurrentDirectory & "\" & s, HSPath & "\" & f)
                        End If
                    Else
                        FileCopy(Environment.CurrentDirectory & "\" & s, HSPath & "\" & f)
                    End If
                Catch copyEx As Exception
                    Dim yn As MsgBoxResult
                    ' Update mode asks the user to free the locked file: OK retries once and ends
                    ' on a second failure, Cancel ends. In restore mode a failed copy is skipped
                    ' silently.
                    If Not BackUpControlFile Then
                        yn = MsgBox("Error copying file " & s & " Please close or kill this process: " & copyEx.Message, MsgBoxStyle.OkCancel + MsgBoxStyle.Critical)
                        If yn = MsgBoxResult.Cancel Then
                            MsgBox("Update failed and BravoBex may not run properly. Please re-run the update")
                            End
                        Else
                            Try
                                HsUtilities.SetNotReadonly(HSPath & "\" & f)
                                FileCopy(Environment.CurrentDirectory & "\" & s, HSPath & "\" & f)
                            Catch ex As Exception
                                MsgBox("Update failed and BravoBex may not run properly. Please re-run the update")
                                End
                            End Try
                        End If
                    End If
                End Try
            End If
        Next

        Label1.Text = "Registering files..."
        HsUtilities.AppendToFile(logfile, vbCrLf & "Registering files " & Now() & vbCrLf)

        Me.Refresh()
        Application.DoEvents()
        Threading.Thread.Sleep(500)

        ' Registration runs after every copy has finished. Code 1 uses regasm, 2 regsvr32 and 3
        ' the executable's own server switches; other codes get no registration.
        For op = 0 To UBound(cp)
            If cp(op) <> "" Then
                files = Split(cp(op), ",")
                f = files(0)
                cnt = CInt(Val(files(1)))

                If cnt = 1 Then
                    Label1.Text = "Registering file " & f
                    Me.Refresh()
                    Application.DoEvents()
                    ' Skipped unless both the installed file and regasm.exe in the runtime
                    ' directory exist.
                    If File.Exists(HSPath & "\" & f) And File.Exists(temp & "\regasm.exe") Then
                        Try

                            Dim sfn As String
                            ' Unregisters before registering; Shell with True waits for each tool
                            ' to exit, so steps never overlap.
                            sfn = """" & temp & "\regasm.exe"" " & """" & HSPath & "\" & f & """ /unregister /silent"
                            Try
                                HsUtilities.AppendToFile(logfile, vbCrLf & "Unregistering file: " & sfn)
                            Catch ex As Exception
                            End Try
                            Shell(sfn, AppWinStyle.NormalFocus, True)

                            Dim tlb As String
                            ' The type library name mirrors the relative path, lowercased:
                            ' Bin\Foo.DLL gives bin\foo.tlb. Replace changes every ".dll"
                            ' occurrence in the path.
                            tlb = Replace(f.ToLower(), ".dll", ".tlb")
                            sfn = """" & temp & "\regasm.exe"" " & """" & HSPath & "\" & f & """ /codebase /silent /tlb:" & tlb
                            Try
                                HsUtilities.AppendToFile(logfile, vbCrLf & "Registering file: " & sfn)
                            Catch ex As Exception
                            End Try
                            Shell(sfn, AppWinStyle.NormalFocus, True)

                        Catch ex As Exception
                            ' Shows the error and continues with the next line.
                            MsgBox(ex.Message)
                        End Try
                    End If
                End If

                If cnt = 2 Then
                    Label1.Text = "Registering OCX file " & f
                    Me.Refresh()
                    Application.DoEvents()
                    Try
                        Dim sfn As String
                        sfn = "regsvr32.exe /u /s " & """" & HSPath & "\" & f & """"
                        Try
                            HsUtilities.AppendToFile(logfile, vbCrLf & "Unregistering OCX file: " & sfn)
                        Catch ex As Exception
                        End Try
                        Shell(sfn, AppWinStyle.NormalFocus, True)

                        sfn = "regsvr32.exe /s " & """" & HSPath & "\" & f & """"
                        Try
                            HsUtilities.AppendToFile(logfile, vbCrLf & "Registering OCX file: " & sfn)
                        Catch ex As Exception
                        End Try
                        Shell(sfn, AppWinStyle.NormalFocus, True)

                    Catch ex As Exception
                    End Try
                End If

                ' EXE registration happens only on NT-family platforms; the failure of either step
                ' is ignored and the other still runs.
                If cnt = 3 And Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    Label1.Text = "Registering EXE file " & f
                    Me.Refresh()
                    Application.DoEvents()
                    Try
                        Dim sfn As String
                        sfn = """" & HSPath & "\" & f & """ /unregserver"
                        Try
                            HsUtilities.AppendToFile(logfile, vbCrLf & "Unregistering EXE file: " & sfn)
                        Catch ex As Exception
                        End Try
                        Shell(sfn, AppWinStyle.NormalFocus, True)
                    Catch ex As Exception
                    End Try

                    Try
                        Dim sfn As String
                        sfn = """" & HSPath & "\" & f & """ /regserver"
                        Try
                            HsUtilities.AppendToFile(logfile, vbCrLf & "Registering EXE file: " & sfn)
                        Catch ex As Exception
                        End Try
                        Shell(sfn, AppWinStyle.NormalFocus, True)
                    Catch ex As Exception
                    End Try
                End If
            End If
        Next

        ' Run GacInstall 
        If File.Exists(Environment.CurrentDirectory & "\gacinstall4_2_1_12.exe") Then
            ' Each of the three installers runs only if it is present in the package directory,
            ' hidden and with silent switches, one after another, waiting for each.
            Label1.Text = "Installing required files in the .NET GAC..."
            Me.Refresh()
            Application.DoEvents()
            Dim sfn = """" & Environment.CurrentDirectory & "\gacinstall4_2_1_12.exe"" /s /v/qn"
            Shell(sfn, AppWinStyle.Hide, True)
        End If
        If File.Exists(Environment.CurrentDirectory & "\gacinstall4_4_0_3.exe") Then
            Label1.Text = "Installing required files in the .NET GAC..."
            Me.Refresh()
            Application.DoEvents()
            Dim sfn = """" & Environment.CurrentDirectory & "\gacinstall4_4_0_3.exe"" /s /v/qn"
            Shell(sfn, AppWinStyle.Hide, True)
        End If
        If File.Exists(Environment.CurrentDirectory & "\gacinstall4_6_0_1.exe") Then
            Label1.Text = "Installing required files in the .NET GAC..."
            Me.Refresh()
            Application.DoEvents()
            Dim sfn = """" & Environment.CurrentDirectory & "\gacinstall4_6_0_1.exe"" /s /v/qn"
            Shell(sfn, AppWinStyle.Hide, True)
        End If

        ' On an embedded OS, native images are rebuilt for up to four files. Presence is tested in
        ' the package directory, but ngen acts on the installed copy, uninstalling before
        ' installing.
        If IsEmbeddedOS() Then
            Label1.Text = "Optimizing files..."
            Me.Refresh()
            Application.DoEvents()
            If File.Exists(Environment.CurrentDirectory & "\scheduler.dll") Then
                Dim sfn = """" & temp & "\ngen"" uninstall """ & HSPath & "\scheduler.dll"""
                Shell(sfn, AppWinStyle.Hide, True)
                sfn = """" & temp & "\ngen"" install """ & HSPath & "\scheduler.dll"""
                Shell(sfn, AppWinStyle.Hide, True)
            End If
            If File.Exists(Environment.CurrentDirectory & "\hs2util.dll") Then
                Dim sfn = """" & temp & "\ngen"" uninstall """ & HSPath & "\hs2util.dll"""
                Shell(sfn, AppWinStyle.Hide, True)
                sfn = """" & temp & "\ngen"" install """ & HSPath & "\hs2util.dll"""
                Shell(sfn, AppWinStyle.Hide, True)
            End If
            If File.Exists(Environment.CurrentDirectory & "\BravoBex.exe") Then
                Dim sfn = """" & temp & "\ngen"" uninstall """ & HSPath & "\BravoBex.exe"""
                Shell(sfn, AppWinStyle.Hide, True)
                sfn = """" & temp & "\ngen"" install """ & HSPath & "\BravoBex.exe"""
                Shell(sfn, AppWinStyle.Hide, True)
            End If
            If File.Exists(Environment.CurrentDirectory & "\Speaker.exe") Then
                Dim sfn = """" & temp & "\ngen"" uninstall """ & HSPath & "\Speaker.exe"""
                Shell(sfn, AppWinStyle.Hide, True)
                sfn = """" & temp & "\ngen"" install """ & HSPath & "\Speaker.exe"""
                Shell(sfn, AppWinStyle.Hide, True)
            End If

            MsgBox("Changes were made to your system. Make sure you commit these changes using HSProtect (System tray icon).")
        End If

        ' Re-enabled so the final WaitForButton can be released.
        ButtonNext.Enabled = True

        If InterActive Then
            If BackUpControlFile Then
                Label1.Text = "Files restored successfully, click Next to exit."
            Else
                Label1.Text = "Update applied successfully, click Next to exit."
            End If

            WaitForButton()
        Else
            Label1.Text = "Update applied successfully"
            ' Unattended runs show the result for three seconds before finishing.
            Threading.Thread.Sleep(3000)
        End If

        If Not BackUpControlFile Then
            Try
                ' Update mode deletes these two documents from the install directory; missing
                ' files and errors are ignored.
                File.Delete(HSPath & "\doc\license.rtf")
            Catch ex As Exception
            End Try
            Try
                File.Delete(HSPath & "\doc\readme.rtf")
            Catch ex As Exception
            End Try
        End If

        Try
            HsUtilities.AppendToFile(logfile, vbCrLf & "Updates complete")
        Catch ex As Exception
        End Try

        ' Only unattended runs restart BravoBex.exe, with the install directory as its working
        ' directory.
        If InterActive = False AndAlso File.Exists(HSPath & "\BravoBex.exe") Then
            ' Full paths are resolved so the started program does not inherit this updater's
            ' working directory.
            Dim p As New Diagnostics.ProcessStartInfo
            p.FileName = Path.GetFullPath(HSPath & "\BravoBex.exe")
            p.WorkingDirectory = Path.GetFullPath(HSPath & "\")
            Process.Start(p)
        End If

        End

    End Sub

    ''' <summary>
    ''' The layout mirrors the native version structure field by field because it is passed by
    ''' reference to GetVersionEx; reordering or resizing fields would misalign every later field.
    ''' </summary>
    Private Structure OSVERSIONINFOEX
        ''' <summary>
        ''' The size of this data structure, in bytes.
        ''' </summary>
        Public dwOSVersionInfoSize As Integer

        ''' <summary>
        ''' The major version number of the operating system.
        ''' </summary>
        Public dwMajorVersion As Integer

        ''' <summary>
        ''' The minor version number of the operating system.
        ''' </summary>
        Public dwMinorVersion As Integer

        ''' <summary>
        ''' The build number of the operating system.
        ''' </summary>
        Public dwBuildNumber As Integer

        ''' <summary>
        ''' The operating system platform.
        ''' </summary>
        Public dwPlatformId As Integer

        ''' <summary>
        ''' A null-terminated string, such as "Service Pack 3", that indicates the 
        ''' latest service pack installed on a Win32 system. If no service pack has 
        ''' been installed, the string is empty.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> _
        Public szCSDVersion As String

        ''' <summary>
        ''' The major version number of the latest service pack installed on the 
        ''' system. For example, for Service Pack 3, the major version number is 3. 
        ''' If no service pack has been installed, the value is 0.
        ''' </summary>
        Public wServicePackMajor As Short

        ''' <summary>
        ''' The minor version number of the latest service pack installed on the 
        ''' system. For example, for Service Pack 3, the minor version number is 0.
        ''' </summary>
        Public wServicePackMinor As Short

        ''' <summary>
        ''' A bit mask that identifies the product suites available on the system.
        ''' </summary>
        Public wSuiteMask As Short

        ''' <summary>
        ''' Any additional information about the system.
        ''' </summary>
        Public wProductType As Byte

        ''' <summary>
        ''' Reserved for future use.
        ''' </summary>
        Public wReserved As Byte

    End Structure

    ''' <summary>
    ''' The ANSI entry point matches the fixed 128-character string field marshalled by value.
    ''' </summary>
    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVERSIONINFOEX) As Integer

    Private Function IsEmbeddedOS() As Boolean
        Dim osvi As OSVERSIONINFOEX
        ' The size field must be set before the call; Len gives the size of the structure.
        osvi.dwOSVersionInfoSize = Len(osvi)
        Try
            ' A zero return or a call that throws both count as not embedded.
            If GetVersionEx(osvi) = 0 Then Return False
        Catch ex As Exception
            Return False
        End Try
        ' True only when bit value 64 is set in the suite mask, e.g. a mask of 320 (256 + 64)
        ' gives True and 256 gives False.
        If (osvi.wSuiteMask And 64) = 64 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Blocks the caller, polling every 10 ms and pumping messages so ButtonNext_Click can run and
    ''' set the flag. There is no timeout; Exit still ends the process from inside the pump.
    ''' </summary>
    Private Sub WaitForButton()
        ButtonNextPressed = False
        Do
            Threading.Thread.Sleep(10)
            Application.DoEvents()
        Loop Until ButtonNextPressed = True

    End Sub


    ''' <summary>
    ''' Scans all processes for a name equal to app_name, ignoring case and surrounding spaces.
    ''' Process names carry no .exe, so callers pass bare names. Errors reading one process are
    ''' swallowed and the scan continues; it returns at the first match.
    ''' </summary>
    Public Function IsRunning(ByVal app_name As String) As Boolean
        Dim cpu_time As TimeSpan
        Dim processes() As Process
        cpu_time = Nothing

        processes = Process.GetProcesses
        Dim x As Integer
        If UBound(processes) > 0 Then
            For x = 0 To UBound(processes)
                Try
                    If processes(x).ProcessName.Trim.ToUpper = app_name.ToUpper Then
                        Return True
                    End If
                Catch ex As Exception When Err.Number <> 5
                Catch ex As Exception When Err.Number = 5 '5 is access denied
                End Try
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same scan as IsRunning, but kills the first matching process and returns True at once; later
    ''' matches keep running.
    ''' </summary>
    Public Function KillProcess(ByVal app_name As String) As Boolean
        Dim cpu_time As TimeSpan
        Dim processes() As Process
        cpu_time = Nothing

        processes = Process.GetProcesses
        Dim x As Integer
        If UBound(processes) > 0 Then
            For x = 0 To UBound(processes)
                Try
                    If processes(x).ProcessName.Trim.ToUpper = app_name.ToUpper Then
                        processes(x).Kill()
                        Return True
                    End If
                Catch ex As Exception When Err.Number <> 5
                Catch ex As Exception When Err.Number = 5 '5 is access denied
                End Try
            Next
        End If
        Return False
    End Function


    ''' <summary>
    ''' Releases WaitForButton.
    ''' </summary>
    Private Sub ButtonNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonNext.Click

        ButtonNextPressed = True

    End Sub

    ''' <summary>
    ''' Opens a download page through LaunchApp with empty extra arguments.
    ''' </summary>
    Private Sub LinkLabelDownloadNET20Framework_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)

        HsUtilities.LaunchApp("http://www.microsoft.com/downloads/details.aspx?FamilyID=0856eacb-4362-4b0d-8edd-aab15c5e04f5&DisplayLang=en", "", "")

    End Sub

    ''' <summary>
    ''' Returns the directory of the module that defines System.Object, which is the running
    ''' runtime's own folder; regasm.exe and ngen are looked up there.
    ''' </summary>
    Private Function GetFrameWorkPath() As String

        Dim objType As Type = GetType(Object)
        Dim modulePath As String = objType.Module.FullyQualifiedName
        Return System.IO.Path.GetDirectoryName(modulePath)

    End Function

End Class
