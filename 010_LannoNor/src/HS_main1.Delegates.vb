' Connects the main form to the core scheduler object gSC_main and to the operating system. Calls
' from the core arrive through IAdminMessageReceiver and are forwarded; the ones that touch menus,
' shutdown or start-up are moved onto the UI thread with Invoke first. Settings are read and
' written through CiniFile in the Config folder under gEXEPath. Menu handlers toggle shared flags
' and save them, and the Closing handler later reads those flags together with systemShutdown,
' which WndProc sets. Separate helpers start external programs, install or remove the service with
' installutil, look up running processes and services, and move queued log text into the window on
' a timer.
Imports System.Threading
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Security.Permissions
Imports System.IO
Imports System.IO.File
Imports Scheduler


Partial Public NotInheritable Class HS_main1
    Inherits Form
    Implements Scheduler.IAdminMessageReceiver

    ''' <summary>
    ''' Carries a launch request in fields so that LaunchAppThread can take no arguments and be used
    ''' directly as a ThreadStart target.
    ''' </summary>
    Public Class clsLaunchApp
        ''' <summary>
        ''' Program or document to start; any value that already holds a path separator or drive
        ''' colon is used as given.
        ''' </summary>
        Public file As String
        Public params As String
        ''' <summary>
        ''' Optional folder that is put in front of file only when file is a bare name.
        ''' </summary>
        Public directory As String

        Sub New()
        End Sub

        ''' <summary>
        ''' The thread apartment for this method is set by whoever creates the thread; the attribute
        ''' does not change how the body runs.
        ''' </summary>
        <MTAThread()> _
            Public Sub LaunchAppThread()
            Dim filename As String
            Dim psi As New ProcessStartInfo


            ' Failures are skipped rather than raised, so a missing program or a rejected start
            ' ends the method without an exception.
            On Error Resume Next
            filename = file
            If Not String.IsNullOrEmpty(directory) Then
                ' The empty If branch keeps file unchanged when it already contains "\", "/" or
                ' ":".
                If InStr(filename, "\") > 0 Or InStr(filename, "/") > 0 Or InStr(filename, ":") > 0 Then
                ElseIf Microsoft.VisualBasic.Right(Trim(directory), 1) = "\" Then

                    ' For directory "C:\App\" and file "run.exe" the result is "C:\App\run.exe";
                    ' the trailing separator is reused rather than doubled.
                    filename = directory & file
                Else
                    ' For directory "C:\App" and file "run.exe" a separator is added, which also
                    ' gives "C:\App\run.exe".
                    filename = directory & "\" & file
                End If
            End If
            psi.FileName = filename
            If Not String.IsNullOrEmpty(params) Then
                psi.Arguments = params
            End If

            Process.Start(psi)

        End Sub

    End Class

    ''' <summary>
    ''' The delegate signatures match the target methods exactly, so Me.Invoke can pass the
    ''' arguments array through to them on the UI thread.
    ''' </summary>
    Public Delegate Sub AddPluginMenuDelegate(ByVal pi_name As String, ByVal mName As String)
    Public Delegate Sub AddPluginMenuExDelegate(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
    Public Delegate Sub ForceFormFrontDelegate(ByVal hwnd As Integer)
    Public Delegate Sub LocalLogEntryDelegate(ByVal entry As String)
    Public Delegate Sub LogMessageDelegate(ByVal msg As String)

    ''' <summary>
    ''' Follows the Win32 OSVERSIONINFOEX layout field by field, so the order and field sizes must
    ''' not change if it is passed to native code.
    ''' </summary>
    Private Structure OSVERSIONINFOEX
        Public dwOSVersionInfoSize As Integer
        Public dwMajorVersion As Integer
        Public dwMinorVersion As Integer
        Public dwBuildNumber As Integer
        Public dwPlatformId As Integer
        ''' <summary>
        ''' The fixed 128-character buffer matches the native inline character array, which the
        ''' marshaller needs to compute the structure size.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> <VBFixedString(128)> _
        Public szCSDVersion As String
        Public wServicePackMajor As Short
        Public wServicePackMinor As Short
        Public wSuiteMask As Short
        Public wProductType As Byte
        Public wReserved As Byte
    End Structure

    Public Delegate Sub RemoveAllPluginMenusDelegate(ByVal pi_name As String)
    Public Delegate Sub ShowNotificationDelegate(ByVal sTitle As String, ByVal sMsg As String)
    Public Delegate Sub StartUpCompletedDelegate()
    Public Delegate Sub UpdateStatusBarDelegate(ByVal msg As String)
    Public Delegate Sub gSC_main_StartShutdownDelegate()
    Public Delegate Sub gsc_main_ClearLogDelegate()
    Public Delegate Sub gsc_main_ConfigChangedDelegate()
    Public Delegate Sub gsc_main_ConfigFileChangedDelegate()


#Region "Variables"


#End Region


    Private Sub SubMenuInstallService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuInstallService.Click
        Dim pos As Integer
        Dim temppath As String
        Dim response As MsgBoxResult

        ' Cancel at this first prompt stops both the install path and the remove path.
        response = MsgBox("Running as a service is for advanced users. Voice recognition and many plug-ins will not work properly when running as a service. It is recommended that you run BravoBex as an application. Press Cancel to exit and not install the service, press OK to install the service.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkCancel)

        If response = MsgBoxResult.Cancel Then Exit Sub

        temppath = ""

        ' Removes the trailing separator: for "C:\App\" InStrRev returns 7 and Mid keeps 6
        ' characters, which gives "C:\App".
        temppath = AppDomain.CurrentDomain.BaseDirectory
        pos = InStrRev(temppath, "\")
        temppath = Mid(temppath, 1, pos - 1)


        ''Check if service is installed
        If ServiceInstalled() Then
            response = MsgBox("This command will remove BravoBex as a service and BravoBex will run as a standard application", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Install/Remove BravoBex Service")

            If response = MsgBoxResult.Ok Then
                ' Removal goes ahead only when both installutil.exe and the service executable are
                ' in the application folder.
                If (System.IO.File.Exists(temppath & "\installutil.exe") = True And System.IO.File.Exists(temppath & "\TalteLix.exe") = True) = True Then

                    ' A running service must be stopped first, so the method stops here before
                    ' installutil is called.
                    If ServiceStatus.ToLower = "running" Then
                        MsgBox("You must stop the service before it can be removed", MsgBoxStyle.Exclamation, "BravoBex")
                        Exit Sub
                    End If

                    ' The /u switch tells installutil to uninstall. It runs once for the main
                    ' service assembly and once for the sentry assembly.
                    LaunchApp(temppath & "\installutil.exe", "/u TalteLix.exe", "")
                    LaunchApp(temppath & "\installutil.exe", "/u HS2SentryService.exe", "")
                    MsgBox("The service has been uninstalled. You need to exit and restart BravoBex before running as an application.", MsgBoxStyle.OkOnly, "BravoBex")
                    ' The menu stays disabled for the rest of this session because the new mode
                    ' takes effect only after a restart.
                    MenuService.Enabled = False

                Else
                    MsgBox("The service was unable to be uninstalled.  A required file is missing or inaccessible.", MsgBoxStyle.OkOnly, "BravoBex")
                End If

            End If
        Else

            response = MsgBox("This command will install BravoBex as a service and BravoBex will run whenever the computer starts", MsgBoxStyle.Information + MsgBoxStyle.OkCancel, "Install/Remove BravoBex Service")

            If response = MsgBoxResult.Ok Then
                If (System.IO.File.Exists(temppath & "\installutil.exe") = True And System.IO.File.Exists(temppath & "\TalteLix.exe") = True) = True Then
                    ' Without /u, installutil registers each assembly as a service, in the same
                    ' order as the removal above.
                    LaunchApp(temppath & "\installutil.exe", "TalteLix.exe", "")
                    LaunchApp(temppath & "\installutil.exe", "HS2SentryService.exe", "")
                    MsgBox("The service has been installed. You need to exit and restart BravoBex before you can start the service.", MsgBoxStyle.Information, "BravoBex")
                    MenuService.Enabled = False
                Else
                    MsgBox("The service was unable to be installed.  A required file is missing or inaccessible.", MsgBoxStyle.OkOnly, "BravoBex")
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True only for PlatformID.Win32NT; any platform not listed falls out of the Select
    ''' without a Return, and the function then returns the default False.
    ''' </summary>
    Public Function IsNT() As Boolean

        Dim osvInfo As OperatingSystem = Environment.OSVersion

        Select Case osvInfo.Platform
            Case PlatformID.Win32NT
                ' Windows NT or later.
                Return True
            Case PlatformID.Win32S
                ' Win32s can exist only on Windows 3.1 and is not supported by the .NET Framework.
                Return False
            Case PlatformID.Win32Windows
                ' Platform is either Win95/98, Win95/98 OSR2, or WinMe.
                Return False
            Case PlatformID.WinCE
                ' WinCE is not supported by the .NET Framework.
                Return False
        End Select

    End Function

    ''' <summary>
    ''' The core can log through the interface; the text goes to gSC_main_LogEntry unchanged.
    ''' </summary>
    Public Sub LogMessage(ByVal msg As String) Implements Scheduler.IAdminMessageReceiver.LogMessage
        gSC_main_LogEntry(msg)
    End Sub

    ''' <summary>
    ''' The core can raise StartShutdown on a worker thread; Invoke blocks that thread until the
    ''' local handler has run on the UI thread.
    ''' </summary>
    Public Sub gSC_main_StartShutdown() Handles gSC_main.StartShutdown

        If Me.InvokeRequired Then
            Dim d As New gSC_main_StartShutdownDelegate(AddressOf gSC_main_StartShutdownLocal)
            Me.Invoke(d, New Object() {})
        Else
            gSC_main_StartShutdownLocal()
        End If


    End Sub

    ''' <summary>
    ''' bShuttingDown is set before the thread starts, so CloseAll and any code that checks the flag
    ''' see it as True from the first moment.
    ''' </summary>
    Public Sub gSC_main_StartShutdownLocal()

        Dim ocp As Threading.ThreadStart
        Dim newthread As Threading.Thread

        ocp = AddressOf CloseAllThreadProc
        ' CloseAll runs on its own thread named "CloseAll", so the UI thread returns at once and
        ' keeps handling messages while shutdown goes on.
        newthread = New Threading.Thread(ocp)
        bShuttingDown = True

        newthread.Name = "CloseAll"
        newthread.Start()


    End Sub


    Private Sub CloseAllThreadProc()
        CloseAll()

    End Sub

    ''' <summary>
    ''' Menu items must be changed on the thread that created the form, so calls from other threads
    ''' are marshalled and the caller waits until the item is added.
    ''' </summary>
    Public Sub AddPluginMenu1(ByVal pi_name As String, ByVal mName As String) Implements Scheduler.IAdminMessageReceiver.AddPluginMenu
        If (Me.InvokeRequired) Then
            Dim d As New AddPluginMenuDelegate(AddressOf AddPluginMenu)
            Me.Invoke(d, New Object() {pi_name, mName})
        Else
            AddPluginMenu(pi_name, mName)
        End If
    End Sub


    Public Sub AddPluginMenuEx1(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String) Implements Scheduler.IAdminMessageReceiver.AddPluginMenuEx
        If (Me.InvokeRequired) Then
            Dim d As New AddPluginMenuExDelegate(AddressOf AddPluginMenuEx)
            Me.Invoke(d, New Object() {pi_name, mName, disp_string})
        Else
            AddPluginMenuEx(pi_name, mName, disp_string)
        End If

    End Sub


    ''' <summary>
    ''' ClearLog, ConfigChanged, ConfigFileChanged and RemoveAllPluginMenus1 forward on the calling
    ''' thread; no Invoke is done here.
    ''' </summary>
    Public Sub ClearLog() Implements Scheduler.IAdminMessageReceiver.ClearLog
        gsc_main_ClearLog()
    End Sub

    Public Sub ConfigChanged() Implements Scheduler.IAdminMessageReceiver.ConfigChanged
        gsc_main_ConfigChanged()
    End Sub

    Public Sub ConfigFileChanged() Implements Scheduler.IAdminMessageReceiver.ConfigFileChanged
        gsc_main_ConfigFileChanged()
    End Sub



    Public Sub RemoveAllPluginMenus1(ByVal pi_name As String) Implements Scheduler.IAdminMessageReceiver.RemoveAllPluginMenus
        RemoveAllPluginMenus(pi_name)
    End Sub

    Public Function GetINISetting(ByVal section As String, ByVal key As String, ByVal default_val As String, Optional ByVal FileName As String = "") As String Implements Scheduler.IAdminMessageReceiver.GetINISetting
        ' An empty location argument is passed, and an empty FileName selects settings.ini.
        Return GetSettingWithFile("", section, key, default_val, FileName)
    End Function

    Public Function GetSettingWithFile(ByVal loc_Renamed As String, ByVal section As String, ByVal key As String, ByVal default_Renamed As String, ByVal FileName As String) As String
        Dim s As String
        Dim storedValue As String = ""
        Dim INI As New CiniFile
        s = ""

        ' A named file is looked up in the Config folder, so FileName should be a bare name such
        ' as "plugin.ini".
        If FileName <> "" Then
            INI.INIFile = gEXEPath & "\Config\" + FileName
        Else
            INI.INIFile = gEXEPath & "\Config\settings.ini"
        End If

        storedValue = INI.GetFile(section, key)
        s = storedValue

        ' When GetFile returns an empty string the default is returned, so a key stored as an
        ' empty string reads the same as a missing key.
        If storedValue = "" Then s = default_Renamed
        GetSettingWithFile = s

    End Function

    ''' <summary>
    ''' Value is taken ByRef to match the interface signature; the save path only reads it.
    ''' </summary>
    Public Sub SaveINISetting(ByVal section As String, ByVal key As String, ByRef Value As Object, Optional ByVal FileName As String = "") Implements Scheduler.IAdminMessageReceiver.SaveINISetting
        SaveSettingWithFile("", section, key, Value, FileName)
    End Sub

    Public Sub SaveSettingWithFile(ByVal loc_Renamed As String, ByVal section As String, ByVal key As String, ByVal Value As Object, ByVal FileName As String)
        Dim sVal As String = ""
        Dim INI As New CiniFile
        ' Errors from the conversion or the write are skipped, so a failed save gives no signal to
        ' the caller.
        On Error Resume Next

        ' Value is converted to text by implicit conversion; for example a Boolean True is written
        ' as "True".
        sVal = Value


        If FileName <> "" Then
            INI.INIFile = gEXEPath & "\Config\" + FileName
        Else
            INI.INIFile = gEXEPath & "\Config\settings.ini"
        End If
        INI.WriteFile(section, key, sVal)

    End Sub

    Private Sub SubMenuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuAbout.Click
        Dim aboutform As New About
        ' Any exception from showing the About form is ignored, so the menu click never fails.
        Try
            aboutform.ShowAbout(gSC_main.gLicenseID, gSC_main.gPassword)
        Catch ex As Exception
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' The running HS2SENTRY process that this program's core started is killed first and the method returns. The sentry service is
    ''' stopped only when no such process was found.
    ''' </summary>
    Public Sub KillSentry()
        Dim myProcesses() As Process
        'Obtain the processes 
        Dim myProcess As Process
        Dim myTimeSpan As New TimeSpan
        Dim i As Integer
        myProcesses = Process.GetProcesses()

        Dim cServices() As System.ServiceProcess.ServiceController
        ' The Sentry is found by the process ID the core recorded when it started it, so no other program's process is ended.
        Dim sentryID As Integer = 0
        Try
            ' If the core cannot supply the ID, sentryID stays 0. No process can then match, and
            ' control goes on to the service search.
            sentryID = gSC_main.SentryProcessID
        Catch ex As Exception
        End Try



        ' UBound is one less than the process count, so the scan runs only when at least two
        ' processes are listed.
        If UBound(myProcesses) > 0 Then
            For i = 0 To UBound(myProcesses)
                ' Each process check is in its own Try, so a process that exits or refuses access
                ' during the scan does not stop the loop.
                Try
                    If sentryID <> 0 AndAlso myProcesses(i).Id = sentryID Then
                        myProcesses(i).Kill()
                        Exit Sub
                    End If
                Catch ex As Exception

                    If Err.Number = 5 Then

                    End If
                End Try

            Next
        End If


        Try

            ' Only when no sentry process was killed is the sentry service searched for by
            ' lower-cased service name; the first match is stopped.
            cServices = System.ServiceProcess.ServiceController.GetServices

            For Each cService As System.ServiceProcess.ServiceController In cServices
                Dim scname As String = cService.ServiceName.ToLower

                If cService.ServiceName.ToLower = "bravobex 2 sentry" Then
                    cService.Stop()
                    Exit Sub
                End If

            Next


        Catch ex As Exception
        Finally
        End Try


    End Sub


    ''' <summary>
    ''' Counts processes whose trimmed, upper-cased name matches. It needs two matches, so one copy
    ''' running alone is not reported.
    ''' </summary>
    Public Function IsBravoBexRunning() As Boolean
        Dim myProcesses() As Process
        'Obtain the processes 
        Dim myProcess As Process
        Dim myTimeSpan As New TimeSpan
        Dim i As Integer
        Dim total As Integer
        myProcesses = Process.GetProcesses()

        ' Processes whose name cannot be read are skipped by the Try, so the count covers only
        ' readable entries.
        If UBound(myProcesses) > 0 Then
            For i = 0 To UBound(myProcesses)
                Try
                    If myProcesses(i).ProcessName.Trim.ToUpper = "BRAVOBEX" Then
                        total = total + 1
                        If total = 2 Then Return True
                    End If
                Catch ex As Exception
                    If Err.Number = 5 Then
                    End If
                End Try

            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Unlike IsBravoBexRunning, one matching service process is enough to return True.
    ''' </summary>
    Public Function IsBravoBexRunningAsAService() As Boolean
        Dim myProcesses() As Process
        'Obtain the processes 
        Dim myProcess As Process
        Dim myTimeSpan As New TimeSpan
        Dim i As Integer
        Dim total As Integer
        myProcesses = Process.GetProcesses()


        If UBound(myProcesses) > 0 Then
            For i = 0 To UBound(myProcesses)
                Try
                    ' The count is at least 1 after any match, so the first matching process
                    ' returns True.
                    If myProcesses(i).ProcessName.Trim.ToUpper = "TALTELIX" Then
                        total = total + 1
                        If total >= 1 Then Return True
                    End If
                Catch ex As Exception

                    If Err.Number = 5 Then

                    End If
                End Try

            Next
        End If
        Return False


    End Function

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The flag is set before base processing, so the Closing handler that Windows triggers
        ' while the session ends lets the form close instead of minimising.
        If m.Msg = WM_QUERYENDSESSION Then systemShutdown = True
        MyBase.WndProc(m)
    End Sub

    Private Sub HS_main_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        ' The flag is cleared after use, so a later close by the user goes back to the minimise
        ' rule.
        If systemShutdown Then
            systemShutdown = False
            e.Cancel = False
            Exit Sub
        End If

        ' With gXcloses on, the close button runs CloseAll and Cancel stays unset, so the form is
        ' allowed to close.
        If gXcloses = True Then
            CloseAll()
            Exit Sub
        End If

        ' By default the close button only minimises the window and keeps the program running.
        e.Cancel = True
        Me.WindowState = FormWindowState.Minimized

    End Sub

    Private Sub SubMenuMinimizeToSystemTray_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuMinimizeToSystemTray.Click
        ' Flips the shared flag, shows it as a checkmark and saves it as "True" or "False" under
        ' [Settings] in settings.ini.
        gMinimizeToSystemTray = Not gMinimizeToSystemTray
        SubMenuMinimizeToSystemTray.Checked = gMinimizeToSystemTray

        SaveINISetting("Settings", "gMinimizeToSystemTray", gMinimizeToSystemTray.ToString)


        ' Reopens the Edit menu that closed on the click, so several options can be toggled one
        ' after another.
        MenuEdit.ShowDropDown()
    End Sub

    Private Sub SubMenuStartMinimized_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStartMinimized.Click
        gStartMinimized = Not gStartMinimized
        SubMenuStartMinimized.Checked = gStartMinimized

        SaveINISetting("Settings", "gStartMinimized", gStartMinimized.ToString)


        MenuEdit.ShowDropDown()
    End Sub

    Private Sub SubMenuSystemInformation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuSystemInformation.Click
        ' LaunchBrowser receives a path relative to the web root, not a full address.
        LaunchBrowser("/abhs")
    End Sub

    Private Sub SubMenuScripts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuScripts.Click
        ' The scripts folder is passed as an argument, so Explorer opens it in a new window.
        LaunchApp("Explorer.exe", gEXEPath & "\scripts", "")
    End Sub


    Private Sub SubMenuDisableFlash_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuDisableFlash.Click
        Dim response As MsgBoxResult
        response = MsgBox("This command will save all changes to flash now and disable flash protection upon re-boot. YOU MUST CLICK CANCEL AND RE-BOOT THE SYSTEM FIRST BEFORE CLICKING OK. (This prevents corrupt data from being saved to the flash)." & vbCrLf & "Continue?", MsgBoxStyle.OkCancel, "Warning, committing active data to flash")
        If response = MsgBoxResult.Cancel Then Exit Sub

        ' ewfmgr commits the current write-filter overlay on drive C: and turns the filter off
        ' from the next boot onward.
        LaunchApp("ewfmgr", "c: -commitanddisable", "")
        MsgBox("Flash writes will be enabled on the next re-boot of the system.")

    End Sub


    Private Sub SubMenuEnableFlash_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuEnableFlash.Click
        ' Turns the write filter back on for drive C: from the next boot onward; nothing is
        ' committed here.
        LaunchApp("ewfmgr", "c: -enable", "")
        MsgBox("Flash will be locked and non-writable on the next re-boot of the system.")
    End Sub

    Private Sub SubMenuRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuRestart.Click
        ' The launcher is started before CloseAll, so it is already running while this instance
        ' shuts down.
        LaunchApp(gEXEPath & "\LaunchHS.exe", "", "")
        CloseAll()
    End Sub


    Private Sub logtimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles logtimer.Tick
        Dim sOut As String = ""
        Dim bFound As Boolean = False
        Try
            ' The timer is stopped while the queue is drained, so a slow LocalLogEntry call cannot
            ' cause ticks to overlap.
            logtimer.Enabled = False
            Do

                ' The If protects the first pass when the queue is empty; the loop then repeats
                ' until every queued entry has been written.
                If LogQ.Count > 0 Then
                    sOut = LogQ.Dequeue

                    LocalLogEntry(sOut)
                    bFound = True


                End If
            Loop While LogQ.Count > 0

        Catch ex As Exception
        End Try

        ' The timer is started again in its own Try, so it resumes even if draining the queue
        ' threw an exception.
        Try
            logtimer.Enabled = True
        Catch ex As Exception

        End Try

    End Sub

    Public Sub gSC_main_StartUpComplete() Handles gSC_main.StartUpComplete
        ' Invoke is called with no InvokeRequired check; from the UI thread it simply runs
        ' StartupCompleted straight away.
        Me.Invoke(New StartUpCompletedDelegate(AddressOf StartupCompleted))

    End Sub

    Public Function GetFile(ByVal fname As String) As String
        Dim s As String = ""
        Dim fh As Integer
        Dim sLen As Integer
        GetFile = ""
        Try
            ' An empty file returns "" without being opened; a missing file makes FileLen throw,
            ' and the Catch also returns "".
            sLen = FileLen(fname)
            If sLen = 0 Then
                GetFile = ""
                Exit Function
            End If
            fh = FreeFile()
            FileOpen(fh, fname, OpenMode.Binary, OpenAccess.Read)

            sLen = LOF(fh)
            ' The string is first filled with LOF spaces because in binary mode FileGet reads as
            ' many bytes as the string has characters; a 10-byte file fills a 10-character buffer.
            s = Space(sLen)
            FileGet(fh, s)
            FileClose(fh)
            GetFile = s
        Catch ex As Exception
            GetFile = ""
        End Try

    End Function


    Private Sub XClosesBravoBexToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuXCloses.Click
        ' The saved gXcloses value decides whether the close button exits or minimises in
        ' HS_main_Closing.
        gXcloses = Not gXcloses
        SubMenuXCloses.Checked = gXcloses
        SaveINISetting("Settings", "gXcloses", gXcloses.ToString)
        MenuEdit.ShowDropDown()
    End Sub

    Private Sub SubMenuStartPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStartPage.Click
        LaunchBrowser("/start/start.aspx")
    End Sub


    Private Sub MenuView_DropDownOpening(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuView.DropDownOpening

        ' The check runs each time the View menu opens, so the item follows the current state of
        ' the html folder.
        If System.IO.File.Exists(gEXEPath & "\html\start\start.aspx") Then
            SubMenuStartPage.Enabled = True
        Else
            SubMenuStartPage.Enabled = False
        End If
    End Sub


    Private Sub SubMenuDisableSplashScreen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuDisableSplashScreen.Click
        ' The checkmark itself holds the state; the saved "True" or "False" is read again at a
        ' later start.
        SubMenuDisableSplashScreen.Checked = Not SubMenuDisableSplashScreen.Checked
        SaveINISetting("Settings", "DisableSplash", SubMenuDisableSplashScreen.Checked.ToString)
    End Sub


    Private Sub UpgradeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpgradeToolStripMenuItem.Click
        ' No directory is given, so the address is passed unchanged to Process.Start and opens in
        ' the default handler.
        LaunchApp("http://www.bravobex.com/upgradebasic.htm", "", "")
    End Sub

    Private Sub ContentsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ContentsToolStripMenuItem.Click
        ' The help file path is relative, so it is resolved against the current working directory.
        Help.ShowHelp(Me, "BravoBex.chm", HelpNavigator.Topic, "AboutBravoBex/Welcome.htm")
    End Sub

    ''' <summary>
    ''' After the core reports that shutdown has finished, the sentry is ended by process ID or,
    ''' failing that, through its service.
    ''' </summary>
    Private Sub gSC_main_ShutdownComplete() Handles gSC_main.ShutdownComplete
        KillSentry()

    End Sub

End Class
