' Main form of a desktop scheduler front end that starts the process, wires global exception
' handlers, restores window geometry and options from INI settings, and builds menus. Startup
' flows from the constructor through HS_main1_Load into StartUp, which either connects to an
' installed service or creates a local Scheduler.SC_main, then StartupCompleted enables menus by
' service state. Events raised by gSC_main (clear log, configuration change, connection test,
' question box) are marshalled back onto the UI thread through Invoke before touching controls.
' The Tools menu is filled from commands.txt and the same file is re-read on each click to find
' the command to launch.
Option Strict Off
Option Explicit On

Imports System.Net.Dns
Imports System.Net
Imports Microsoft.Win32
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms
Imports System.ServiceProcess

Partial Public NotInheritable Class HS_main1
	Inherits System.Windows.Forms.Form
	Implements Scheduler.IAdminMessageReceiver
	''' <summary>
	''' Built as major.minor.build.private during load and written into every error report, so
	''' reports raised before that step show it empty.
	''' </summary>
	Public EXEVersion As String = ""

#Region "LogQ"
	Private gLogName As String = ""
	Private gLogMemEnabled As Boolean = True
    Private IEAppPath As String = ""
    Private gEXEPath As String = ""

    ''' <summary>
    ''' Current log order; gsc_main_ConfigChangedLocal compares it with the INI value and clears the
    ''' log when the order flips.
    ''' </summary>
    Private bTopDown As Boolean = True

	Dim bStartupDone As Boolean = False
	Dim bShuttingDown As Boolean = False
	Private bTimerStarted As Boolean = False

	''' <summary>
	''' Twelve slots, indices 0 through 11.
	''' </summary>
	Private mnuItemTags(11) As String

	''' <summary>
	''' Notification timings in milliseconds; StartUp replaces them from INI, and its defaults
	''' differ from these (NTimeToStay 6000 there versus 5000 here, NTimeToHide 1000 versus 500).
	''' </summary>
	Public NTimeToShow As Integer = 300
	Public NTimeToStay As Integer = 5000
	Public NTimeToHide As Integer = 500
	Public NTitleFontName As String = "Tahoma"
	''' <summary>
	''' The size fields are strings, so numeric values assigned from Val are stored as their text.
	''' </summary>
	Public NTitleFontSize As String = 12
	Public NContentFontName As String = "Tahoma"
	Public NContentFontSize As String = 12
#End Region


#Region "Istance"
	<STAThread()> _
	Public Shared Sub Main()
		' Must run before any form is created so controls pick up visual styles.
		Application.EnableVisualStyles()


		' All startup work runs inside the constructor, so by the time Application.Run starts the
		' message loop the form is loaded, or the process has already ended.
		Dim x As New HS_main1
		Application.Run(x)
	End Sub


	'*****************************************************************************
	'*****************************************************************************
	Private Sub MYExceptionHandler(ByVal sender As System.Object, _
	 ByVal e As System.UnhandledExceptionEventArgs)

		' Handles exceptions reaching the AppDomain from any thread; the web server is stopped
		' first, with its own failures ignored, so a broken server cannot block the report.
		Dim ex As System.Exception = e.ExceptionObject
		Dim frmError As New FrmError()

		Try
			gSC_main.StopWebServer()
		Catch exW As Exception
		End Try


		' The report ends with a prompt line so the user can type what they were doing into the
		' same text box before the modal dialog closes.
		frmError.TxtMessage.Text = Now.ToString & vbCrLf & ex.Message & _
		 vbCrLf & "BravoBex version: " & EXEVersion & vbCrLf & _
				   "Source: " & ex.Source & vbCrLf & _
				   "Target: " & ex.TargetSite.ToString() & vbCrLf & _
					"Stack trace: " & vbCrLf & ex.StackTrace & _
					vbCrLf & vbCrLf & "Please specify what you were doing at the time of this error:" & vbCrLf


		frmError.ShowDialog()
	End Sub

	'**************************************************************************
	'**************************************************************************
	Private Sub MYThreadHandler(ByVal sender As System.Object, _
	 ByVal e As System.Threading.ThreadExceptionEventArgs)

		' Same report as the domain handler, but for exceptions on Windows Forms UI threads; it
		' does not stop the web server.
		Dim ex As System.Exception = e.Exception
		Dim frmError As New FrmError()

		frmError.TxtMessage.Text = Now.ToString & vbCrLf & ex.Message & _
		 vbCrLf & "BravoBex version: " & EXEVersion & vbCrLf & _
					"Source: " & ex.Source & vbCrLf & _
					"Target: " & ex.TargetSite.ToString() & vbCrLf & _
					"Stack trace: " & vbCrLf & ex.StackTrace & _
					vbCrLf & vbCrLf & "Please specify what you were doing at the time of this error:" & vbCrLf

		frmError.ShowDialog()

	End Sub


#End Region


	''' <summary>
	''' InitializeComponent must come first because both the tray icon setup and the load routine
	''' touch designer controls.
	''' </summary>
	Sub New()
        MyBase.New()
		InitializeComponent()

		InitSystemTrayIcon()

		' Called directly from the constructor rather than from the form's Load event, so loading
		' happens before Application.Run shows the form.
		HS_main1_Load()


	End Sub

    'handles the doubleclick on the notify icon
    Private Sub notifyIcon1_DoubleClick(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyIcon1.DoubleClick
        ' Show the form when the user double clicks on the notify icon.

        ' Set the WindowState to normal if the form is minimized.
        If (Me.WindowState = FormWindowState.Minimized) Then
            ' Restoring from Minimized before Activate is needed, since activating a minimized
            ' window leaves it on the taskbar.
            Me.WindowState = FormWindowState.Normal

        End If
        ' Activate the form.
        Me.Activate()
    End Sub

#Region "HS_main1_Load"
    Private Sub HS_main1_Load()
        Try

            'handles unhandled exceptions and thread exceptions
            Dim currentDomain As AppDomain = AppDomain.CurrentDomain
            ' Handlers are attached before anything else so failures during the rest of loading
            ' reach the error dialog.
            AddHandler currentDomain.UnhandledException, AddressOf MYExceptionHandler
            AddHandler Application.ThreadException, AddressOf MYThreadHandler

        Catch exAll As Exception
        End Try


        Try

            ' LogQ is a thread-safe wrapper over LogQ_Real, letting scheduler threads enqueue log
            ' lines while the UI reads them.
            LogQ_Real = New System.Collections.Queue
            LogQ = System.Collections.Queue.Synchronized(LogQ_Real)

            gEXEPath = System.IO.Path.GetDirectoryName(System.AppDomain.CurrentDomain.BaseDirectory)


            ' A second instance shows a warning and ends the whole process immediately.
            If IsBravoBexRunning() Then
                MsgBox("BravoBex is already running", MsgBoxStyle.Exclamation, "BravoBex")
                End
            End If

            gMinimizeToSystemTray = False

            gStartMinimized = False
            gXcloses = False

            ' Val yields 0 for text that is not numeric, so a damaged MainWidth entry gives a
            ' zero-width window rather than an error.
            lMainLeft = Val(Trim(GetINISetting("Settings", "MainLeft", "0", "")))
            lMainTop = Val(Trim(GetINISetting("Settings", "MainTop", "0", "")))
            lMainWidth = Val(Trim(GetINISetting("Settings", "MainWidth", "640", "")))
            lMainHeight = Val(Trim(GetINISetting("Settings", "MainHeight", "480", "")))

            Me.Left = lMainLeft
            Me.Top = lMainTop
            Me.Width = lMainWidth
            Me.Height = lMainHeight


            ' gStartMinimized was just set to False, so this always takes the Else branch and
            ' shows the form.
            If gStartMinimized Then
            Else
                Me.WindowState = FormWindowState.Normal
                Me.Refresh()
                Me.Show()
            End If


            ' CBool accepts "True" or "False" text; any other value throws and the outer Catch
            ' reports it and skips the rest of loading.
            If CBool(GetINISetting("Settings", "DisableSplash", "False", "")) Then
                SubMenuDisableSplashScreen.Checked = True
            Else
                SubMenuDisableSplashScreen.Checked = False

                Dim splashForm As New FrmSplash()
                splashForm.Show()

            End If

            EXEVersion = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMajorPart & "." & _
                            FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileMinorPart & "." & _
                            FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FileBuildPart & "." & _
                            FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).FilePrivatePart

            Dim osvi As OSVERSIONINFOEX
            ' The structure size must be set before GetVersionEx reads into it; if the call
            ' returns 0 the suite check is skipped and startup continues.
            osvi.dwOSVersionInfoSize = Len(osvi)

            If GetVersionEx(osvi) = 0 Then
            Else
                ' Only the &H40 bit of wSuiteMask is tested; when it is clear the program exits
                ' after the message.
                If (osvi.wSuiteMask And &H40) = &H40 Then
                Else
                    MsgBox("This version of BravoBex will not run on this operating system", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical)
                    End
                End If

            End If
            Dim ipEntry As IPHostEntry
            Try
                ' The resolved name is upper-cased so it can be compared with the scheduler's
                ' server host in StartUp; resolution failure falls back to "Unknown".
                ipEntry = Dns.GetHostEntry("localhost")
                gThisHost = ipEntry.HostName.ToUpper
            Catch exT As Exception
                gThisHost = "Unknown"
            End Try


            gLoading = True

            UpdateStatusBar("BravoBex is starting up...")

            ' All top menus stay disabled until StartupCompleted decides which ones the service
            ' state allows.
            MenuFile.Enabled = False
            MenuView.Enabled = False
            MenuEdit.Enabled = False
            MenuTools.Enabled = False
            MenuService.Enabled = False
            MenuHelp.Enabled = False

            UpgradeToolStripMenuItem.Visible = False
            SubMenuEnableFlash.Visible = True
            SubMenuDisableFlash.Visible = True
            SubMenuMinimizeToSystemTray.Visible = False

            SubMenuStartMinimized.Visible = False


            IEAppPath = IEPath()
            InitStatusBar()

            ' Service detection runs only when IsNT or ServiceAnswers returns True; otherwise the
            ' program behaves as if no service exists.
            If IsNT() OrElse ServiceAnswers() Then
                gServiceInstalled = ServiceInstalled()
            Else
                gServiceInstalled = False
            End If


            SubMenuImport.Visible = True
            SubMenuImport.Enabled = True

			InitPlugMenus()

			' this code reads the commands.txt file to setup the menu.

			Dim ret As String
			' Each non-empty line not starting with an apostrophe is split on commas and its first
			' field becomes a Tools item; for example "Edit,editor.exe,0" adds "Edit". A bad line
			' is skipped by its own Try.
			ret = GetFile("commands.txt")
			If ret = "" Then
			Else
				Dim lines() As String
				Dim s As Integer
				lines = Split(ret, vbCrLf)
				For s = 0 To UBound(lines)
					Try
						If lines(s) <> "" Then
							If Mid(lines(s), 1, 1) <> "'" Then
								Dim commandstuff() As String

								commandstuff = Split(lines(s), ",")

								MenuTools.DropDownItems.Add(commandstuff(0), Nothing, AddressOf MenuToolsSelect)

							End If
						End If
					Catch ex As Exception

					End Try
				Next
			End If

            ' StartUp runs last, after the Tools items exist and the service flag is known.
            StartUp()

        Catch exAll As Exception
            MsgBox("Error loading (Load): " & exAll.Message & " Line: " & Err.Erl.ToString, MsgBoxStyle.OkOnly)
        End Try

    End Sub
#End Region

#Region "MenuToolsSelect"

	''' <summary>
	''' The clicked item is matched by its text against field 0 of each commands.txt line, and the
	''' first match wins because each branch exits the loop.
	''' </summary>
	Private Sub MenuToolsSelect(ByVal sender As Object, ByVal e As EventArgs)
		Dim Item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)


		Try


			Dim ret As String
			ret = GetFile("commands.txt")
			If ret = "" Then
			Else
				Dim lines() As String
				Dim s As Integer
				lines = Split(ret, vbCrLf)
				For s = 0 To UBound(lines)
					Try
						If lines(s) <> "" Then
							If Mid(lines(s), 1, 1) <> "'" Then
								Dim commandstuff() As String

								commandstuff = Split(lines(s), ",")


								If commandstuff(0) = Item.Text Then
									' Field 2 selects how field 1 is launched: "1" opens it as a
									' Control Panel applet through rundll32, "2" runs it in a
									' console that stays open, anything else runs it as a command
									' line. Lines with fewer than three fields throw and are
									' skipped.
									If commandstuff(2) = "1" Then
										Shell("rundll32.exe shell32.dll,Control_RunDLL " & commandstuff(1) & ",,0", AppWinStyle.NormalFocus)
										Exit For
									ElseIf commandstuff(2) = "2" Then
										Shell("cmd /K " & commandstuff(1), AppWinStyle.NormalFocus)
										Exit For

									Else
										Shell(commandstuff(1), AppWinStyle.NormalFocus)
										Exit For
									End If
								End If
							End If
						End If
					Catch ex As Exception
					End Try
				Next

			End If

		Catch ex2 As Exception
		End Try

	End Sub

#End Region

#Region "StartUp"
	Private Sub StartUp()
		Dim sTmp As String = ""
		gLoading = True

		' From here any failing statement is skipped and execution continues with the next one.
		On Error Resume Next


        If gServiceInstalled Then
            ' If the service is running but cannot be reached the process ends; a stopped service
            ' falls through to the timer.
            If (ServiceStatus().ToLower = "running") Then
                If Not ConnectToService() Then
                    MsgBox("The BravoBex Service is running, but a connection to it could not be made", MsgBoxStyle.Exclamation, "BravoBex")
                    End
                End If
            End If

            ' The service timer ticks every second and restarts itself after each tick.
            ServiceTimer.Interval = 1000
            ServiceTimer.AutoReset = True
            ServiceTimer.Start()
        Else
            gServiceInstalled = False
        End If



		gJustLoaded = True

		If Not gServiceInstalled Then

			gSC_main = Nothing
			' With no service, a local scheduler is created and given the program folder and
			' version before Init is called further down.
			gSC_main = New Scheduler.SC_main
			gSC_main.SetPath(gEXEPath)
			gSC_main.SetEXEVersion(EXEVersion)
		End If

		bTopDown = CBool(GetINISetting("Settings", "LogOrder", "True", ""))


		NTimeToShow = Val(Trim((GetINISetting("Settings", "NTimeToShow", "300", ""))))
		NTimeToStay = Val((Trim(GetINISetting("Settings", "NTimeToStay", "6000", ""))))
		NTimeToHide = Val(Trim((GetINISetting("Settings", "NTimeToHide", "1000", ""))))
        NTitleFontName = Trim(GetINISetting("Settings", "NTitleFontName", "Tahoma", ""))
		NTitleFontSize = Val(Trim((GetINISetting("Settings", "NTitleFontSize", "12", ""))))
		NContentFontName = Trim(GetINISetting("Settings", "NContentFontName", "Tahoma", ""))
		NContentFontSize = Val(Trim((GetINISetting("Settings", "NContentFontSize", "12", ""))))

		' Init runs after the notification settings are read, and only for the local scheduler.
		If Not gServiceInstalled Then gSC_main.Init()

		' Host names are trimmed before comparison; a scheduler host different from this machine's
		' name sets bNotLocal.
		If Trim(gThisHost) <> Trim(gSC_main.GetServerHost) Then
			bNotLocal = True
		Else
			bNotLocal = False
		End If
		' Reading Me.Handle creates the window handle if needed and hands it to the scheduler.
		gSC_main.gHSHandle = Me.Handle

        sTmp = GetINISetting("Settings", "gSelectedIRInterface", "", "")
        ' An empty interface setting hides the infrared signals menu entirely.
        If sTmp = "" Then
            SubMenuInfraredSignals.Visible = False
            SubMenuInfraredSignals.Enabled = False
        End If

		ctxMenu = New System.Windows.Forms.ContextMenu()
		ctxMenu.MenuItems.Add("Clear Log", AddressOf ctxMenuClearLog)
		ctxMenu.MenuItems.Add("Copy", AddressOf ctxMenuCopy)
		Me.ListView.ContextMenu = ctxMenu

		gLoading = False

		' Called after gLoading is cleared so the configuration pass runs as a normal update.
		gsc_main_ConfigChanged()

		logtimer.Interval = 200
		logtimer.Enabled = True

        ' The title shows the configuration file named in the INI, or nothing after the dash when
        ' unset.
        Me.Text = "BravoBex - " & GetINISetting("Settings", "configfile", "", "")


        'check to see if service is installed
        If gServiceInstalled Then
            ' StartupCompleted is invoked here only when the service is installed.
            StartupCompleted()
        End If


	End Sub

#End Region

    Private Sub StartupCompleted()

        ' The Service menu is hidden on every path, even though later branches set it Enabled.
        MenuService.Visible = False

        If Not gServiceInstalled Then
            HSMaxLog = gSC_main.MemLogSize
            gLaunchWebStartup = gSC_main.HSLaunchWebStartup
            gUseIEBrowser = gSC_main.HSUseIEBrowser
        End If

        If gServiceInstalled Then
            MenuService.Enabled = True

            ' A running service unlocks File, Edit, View and Help; a stopped one leaves only File
            ' with Exit usable and writes two guidance lines into a freshly cleared log.
            If (ServiceStatus().ToLower = "running") Then
                MenuFile.Enabled = True
                MenuEdit.Enabled = True
                MenuView.Enabled = True
                MenuHelp.Enabled = True
            Else
                MenuFile.Enabled = True

                MenuService.Enabled = True

                SubMenuOpen.Enabled = False
                SubMenuSaveAs.Enabled = False
                SubMenuImport.Enabled = False
                SubMenuExit.Enabled = True
                ClearLog_Click()

                ' The prefix is passed unchanged to the log routine together with the message
                ' text.
                gSC_main_LogEntry("-~!~-~!~BravoBex is installed as a service, but is not running.")
                gSC_main_LogEntry("-~!~-~!~Select the Service menu to start the service, or remove it.")

            End If

        End If


        ' The local scheduler path unlocks the same menus and copies log size and browser options
        ' from the scheduler.
        If Not gServiceInstalled Then
            MenuFile.Enabled = True
            MenuEdit.Enabled = True
            MenuView.Enabled = True
            MenuHelp.Enabled = True
            MenuService.Enabled = True
            HSMaxLog = gSC_main.MemLogSize
            gLaunchWebStartup = gSC_main.HSLaunchWebStartup
            gUseIEBrowser = gSC_main.HSUseIEBrowser
        End If

        MenuTools.Enabled = True
        SubMenuStartPage.Visible = False

        ' Menus are fetched from the scheduler only when the service exists and is running.
        If (gServiceInstalled And ServiceStatus().ToLower = "running") Then
            gSC_main.GetMenus()
        End If

        UpdateStatusBar("Idle")

        If gLaunchWebStartup Then
            LaunchBrowser("/")
        End If

        If gStartMinimized Then
            Me.WindowState = FormWindowState.Minimized

        End If

        SubMenuStartMinimized.Checked = gStartMinimized
        SubMenuMinimizeToSystemTray.Checked = gMinimizeToSystemTray
        SubMenuXCloses.Checked = gXcloses
        SubMenuDisableSplashScreen.Checked = CBool(GetINISetting("Settings", "DisableSplash", "False", ""))
    End Sub
  
#Region "gsc_main_ClearLog"
  Public Sub gsc_main_ClearLog() Handles gSC_main.HSClearLog
    ' Scheduler events may arrive on other threads, so the work is marshalled onto the UI thread
    ' before the log control is touched.
    If Me.InvokeRequired Then
      Me.Invoke(New gsc_main_ClearLogDelegate(AddressOf gsc_main_ClearLogLocal))
    Else
      gsc_main_ClearLogLocal()
    End If
  End Sub

  Public Sub gsc_main_ClearLogLocal()
    Try
      ClearLog_Click()
    Catch exAll As Exception
    ' Failures are logged rather than shown, so a scheduler event never raises a dialog here.
    WriteMonLocal("Error", "gsc_main_ClearLog error " & Err.Number.ToString & ", " & exAll.Message)
    End Try

  End Sub
#End Region

#Region "gsc_main_ConfigChanged"

  Public Sub gsc_main_ConfigChanged() Handles gSC_main.HSConfigChanged
    If Me.InvokeRequired Then
      Me.Invoke(New gsc_main_ConfigChangedDelegate(AddressOf gsc_main_ConfigChangedLocal))
    Else
      gsc_main_ConfigChangedLocal()
    End If
  End Sub

  Public Sub gsc_main_ConfigChangedLocal()
    Try

      gLogToBalloon = CBool(GetINISetting("Settings", "gLogShowBalloon", "1", ""))

      gLogMemEnabled = CBool(GetINISetting("Settings", "log_mem", "1", ""))

      ' If LogOrder changed, for example from True to False, the log is cleared before bTopDown
      ' takes the new value, so old lines are never left in the opposite order.
      Dim LastTopDown As Boolean = CBool(GetINISetting("Settings", "LogOrder", "True", ""))
      ' CInt throws on non-numeric logsize text, which lands in the Catch and leaves the remaining
      ' settings untouched.
      HSMaxLog = CInt(GetINISetting("Settings", "logsize", "30000", ""))


      If LastTopDown <> bTopDown Then
        gsc_main_ClearLog()
        bTopDown = LastTopDown
      End If

    Catch exAll As Exception
    WriteMonLocal("Error", "gsc_main_ConfigChanged error " & Err.Number.ToString & ", " & exAll.Message)
    End Try

  End Sub
#End Region

#Region "gSC_Main_TestConnection"
  Public Sub gSC_Main_TestConnection() Handles gSC_main.TestConnection
    Try
      ' The scheduler reads this fixed reply to confirm the UI is responding.
      gSC_main.TestConnectionResponse = "Yes, I am here."


    Catch exAll As Exception
    End Try

  End Sub
#End Region

#Region "gSC_Main_HSMsgBox"
  Public Sub gSC_Main_HSMsgBox(ByVal mess As String) Handles gSC_main.HSMsgBox
    Try
      ' The Yes/No choice is stored as its numeric MsgBoxResult, 6 for Yes and 7 for No, for the
      ' scheduler to read back.
      gSC_main.HSMsgBoxResult = CInt(MsgBox(mess, MsgBoxStyle.Question + MsgBoxStyle.YesNo, "BravoBex Updater Package Question"))
    Catch exAll As Exception
    End Try

  End Sub
#End Region

#Region "InitStatusBar"
  Private Sub InitStatusBar()
    Try
      UpdateStatusBar("Idle")

    Catch exAll As Exception
    MsgBox("InitStatusBar error " & Err.Number.ToString() & ", " & exAll.Message)
    End Try

  End Sub
#End Region

#Region "UpdateStatusBar (2) "

  ''' <summary>
  ''' Safe to call from any thread; when called off the UI thread the text is passed through Invoke
  ''' to LocalUpdateStatusBar.
  ''' </summary>
  Private Sub UpdateStatusBar(ByVal txt As String)
    If Me.InvokeRequired Then
      Me.Invoke(New UpdateStatusBarDelegate(AddressOf LocalUpdateStatusBar), txt)
    Else
      LocalUpdateStatusBar(txt)
    End If
  End Sub

  Private Sub LocalUpdateStatusBar(ByVal txt As String)
    Try
      Me.StatusBarPanel1.Text = txt
    Catch exAll As Exception
MsgBox("UpdateStatusBar error " & Err.Number.ToString() & ", " & exAll.Message)
    End Try

  End Sub
#End Region

#Region "Init Plugin Menus "
  ''' <summary>
  ''' Resets all eleven plugin menus to empty, hidden and without sub-items; errors are skipped
  ''' statement by statement.
  ''' </summary>
  Private Sub InitPlugMenus()
    On Error Resume Next


    ' hiding all the plugin menus
    ' and erasing the dropdown items
    ' and clearing the menu text.
    MnuPlug01.Text = ""
    MnuPlug02.Text = ""
    MnuPlug03.Text = ""
    MnuPlug04.Text = ""
    MnuPlug05.Text = ""
    MnuPlug06.Text = ""
    MnuPlug07.Text = ""
    MnuPlug08.Text = ""
    MnuPlug09.Text = ""
    MnuPlug10.Text = ""
    MnuPlug11.Text = ""

	MnuPlug01.Visible = False
	MnuPlug02.Visible = False
	MnuPlug03.Visible = False
	MnuPlug04.Visible = False
	MnuPlug05.Visible = False
	MnuPlug06.Visible = False
	MnuPlug07.Visible = False
	MnuPlug08.Visible = False
	MnuPlug09.Visible = False
	MnuPlug10.Visible = False
	MnuPlug11.Visible = False

    For Each item As ToolStripItem In MnuPlug01.DropDownItems
      MnuPlug01.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug02.DropDownItems
      MnuPlug02.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug03.DropDownItems
      MnuPlug03.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug04.DropDownItems
      MnuPlug04.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug05.DropDownItems
      MnuPlug05.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug06.DropDownItems
      MnuPlug06.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug07.DropDownItems
      MnuPlug07.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug08.DropDownItems
      MnuPlug08.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug09.DropDownItems
      MnuPlug09.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug10.DropDownItems
      MnuPlug10.DropDownItems.Remove(item)
    Next

    For Each item As ToolStripItem In MnuPlug11.DropDownItems
      MnuPlug11.DropDownItems.Remove(item)
    Next

  End Sub
#End Region



End Class
