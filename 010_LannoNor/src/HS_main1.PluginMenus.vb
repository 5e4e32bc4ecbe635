' Builds the main form's tray icon and menu, turns log text from gSC_main into log-view rows and
' balloon tips, shuts the program down, and maps plugin menus onto eleven fixed top-level slots,
' MnuPlug01 to MnuPlug11. Handlers for gSC_main events that change controls check InvokeRequired
' and marshal onto the form's thread first. The log handler only queues text on LogQ, and
' LocalLogEntry does the parsing and display. For plugin slots, the add methods find a slot by its
' menu Text, removal finds it through mnuItemTags, and the click handlers record the chosen slot
' in mnuClickIndex and mnuClickName.
Imports System.IO
Imports System.Threading
Imports Scheduler
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

Partial Public Class HS_main1
    Inherits System.Windows.Forms.Form
    Implements Scheduler.IAdminMessageReceiver


#Region " Windows Form Designer generated code "

#Region "iplugin"

#End Region

#End Region

    ''' <summary>
    ''' Builds the tray context menu in code. The service item is added only when gServiceInstalled
    ''' is set, and its caption reflects ServiceStatus only as it stood when this ran.
    ''' </summary>
    Private Sub InitSystemTrayIcon()
        Try
            ' Create components to be placed in the container.
            ' Normally, Visual Studio .NET generates this code
            ' in the InitializeComponent() procedure.
            Me.components = New System.ComponentModel.Container
            Me.contextMenu1 = New System.Windows.Forms.ContextMenu
            Me.NotifyMenuExit = New System.Windows.Forms.MenuItem()
            Me.NotifyMenuLog = New System.Windows.Forms.MenuItem()
            Me.NotifyMenuViewStatus = New System.Windows.Forms.MenuItem()
            Me.NotifyMenuService = New System.Windows.Forms.MenuItem()

            ' Initialize contextMenu1
            If gServiceInstalled Then
                ' Which array is used decides whether the service item appears at all. The Index
                ' assignments below then reorder whatever was added.
                Me.contextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.NotifyMenuExit, Me.NotifyMenuLog, Me.NotifyMenuViewStatus, Me.NotifyMenuService})
            Else
                Me.contextMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.NotifyMenuExit, Me.NotifyMenuLog, Me.NotifyMenuViewStatus})
            End If


            ' Initialize the menu items
            Me.NotifyMenuExit.Index = 0
            ' Setting a MenuItem's Index moves it within its parent menu. Setting each item to 0
            ' in turn pushes each one to the top, so the items end up in the reverse of the
            ' AddRange order. With no service installed, NotifyMenuService has no parent and its
            ' Index has no effect.
            Me.NotifyMenuExit.Text = "E&xit"
            Me.NotifyMenuLog.Index = 0
            Me.NotifyMenuLog.Text = "&View Event Log"
            Me.NotifyMenuViewStatus.Index = 0
            Me.NotifyMenuViewStatus.Text = "&View Devices"
            Me.NotifyMenuService.Index = 0
            If gServiceInstalled Then
                ' The status is lowercased before comparing, so "Running" also matches. Any other
                ' status, such as stopped or paused, gets the Start caption.
                If ServiceStatus.ToLower() = "running" Then
                    Me.NotifyMenuService.Text = "&Stop Service"
                Else
                    Me.NotifyMenuService.Text = "&Start Service"
                End If
            End If


            ' ClientSize is the size of the client area of the form.
            ' AutoScaleBaseSize is used to adapt your UI to user font 
            ' size preferences.
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.ClientSize = New System.Drawing.Size(292, 266)
            ' This bare title is what gsc_main_ConfigFileChangedLocal falls back to when no config
            ' file is set.
            Me.Text = "BravoBex"

            ' Initialize NotifyIcon1
            Me.NotifyIcon1.Icon = GetEmbeddedIcon("LannoNor.hs2.ico")
            ' GetEmbeddedIcon returns Nothing rather than throwing when the resource cannot be
            ' loaded, so the tray icon may have no image.
            Me.NotifyIcon1.ContextMenu = Me.contextMenu1
            Me.NotifyIcon1.Text = "BravoBex"
            ' LocalLogEntry shows balloon tips only while the icon is visible, so this also
            ' enables them.
            Me.NotifyIcon1.Visible = True


        Catch ex As Exception
            ' A failure anywhere above leaves the tray menu partly built. It is reported to the
            ' user and not rethrown.
            MsgBox("InitSystemTrayIcon error " & Err.Number.ToString & ", " & ex.Message)
        End Try
    End Sub

    ' NotifyIconExit_Click procedure occurs whenever a user clicks the Exit context menu item. 
    Private Sub NotifyMenuExit_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles NotifyMenuExit.Click
        ' KillSentry runs before CloseAll. CloseAll ends the process with End, so nothing after it
        ' in this handler would run.
        KillSentry()
        CloseAll()
    End Sub

    ' NotifyMenuLog_Click procedure occurs whenever a user clicks the View Log context menu item. 
    Private Sub NotifyMenuLog_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles NotifyMenuLog.Click
        'restore original window size
        Me.Show()
        ' Restores the bounds held in lMainLeft, lMainTop, lMainWidth and lMainHeight. CloseAll
        ' refreshes these and writes them to the INI file only when the window is in the Normal
        ' state on exit.
        Me.Left = Me.lMainLeft
        Me.Top = Me.lMainTop
        Me.Width = Me.lMainWidth
        Me.Height = Me.lMainHeight
        Me.WindowState = FormWindowState.Normal
        Me.Refresh()
    End Sub

    ' NotifyMenuViewStatus_Click procedure occurs whenever a user clicks the View Devices context menu item. 
    Private Sub NotifyMenuViewStatus_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles NotifyMenuViewStatus.Click
        ' Opens the device status page by passing the "/stat" path to LaunchBrowser.
        LaunchBrowser("/stat")
    End Sub

    ''' <summary>
    ''' The name must be the full manifest resource name. GetListOfEmbeddedResources lists the valid
    ''' ones. Any failure inside the Try is swallowed and gives Nothing, including a name that
    ''' matches no resource, which leaves a null stream for the Icon constructor.
    ''' </summary>
    Public Function GetEmbeddedIcon(ByVal strName As String) As System.Drawing.Icon
        Try
            Dim myAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim myIconStream As System.IO.Stream = Nothing
            myIconStream = myAssembly.GetManifestResourceStream(strName)
            Dim myIcon As New System.Drawing.Icon(myIconStream)
            Return myIcon
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns every manifest resource name in the running assembly, in the exact form that
    ''' GetEmbeddedIcon expects.
    ''' </summary>
    Public Function GetListOfEmbeddedResources() As Array
        Dim myAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        Return myAssembly.GetManifestResourceNames()
    End Function
    ''' <summary>
    ''' gSC_main may raise this from another thread, so the caption update is sent to the form's
    ''' thread through Invoke.
    ''' </summary>
    Public Sub gsc_main_ConfigFileChanged() Handles gSC_main.ConfigFileChanged
        ' if this method is called on a different thread, the form's InvokeRequired will be true.

        If Me.InvokeRequired Then
            ' Call the local method on the thread that created the form, this time to update the form caption.
            Me.Invoke(New gsc_main_ConfigFileChangedDelegate(AddressOf gsc_main_ConfigFileChangedLocal), New Object() {})
        Else
            ' This will run on the same thread where the form was created. Can change GUI directly.
            gsc_main_ConfigFileChangedLocal()
        End If

    End Sub
    Public Sub gsc_main_ConfigFileChangedLocal()
        Dim configFile As String = ""
        Try
            ' The empty default means a missing key is treated the same as an empty one.
            configFile = GetINISetting("Settings", "configfile", "", "")

            ' Nothing or an empty setting gives the bare title.
            If String.IsNullOrEmpty(configFile) Then
                Me.Text = "BravoBex"
            Else
                ' For example, a configfile value of "home.cfg" gives the caption "BravoBex -
                ' home.cfg".
                Me.Text = "BravoBex - " & configFile
            End If

        Catch ex As Exception
            MsgBox("gsc_main_ConfigFileChanged error " & Err.Number.ToString & ", " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only queues the raw text on LogQ and touches no control, so it can run on whatever thread
    ''' raised the event. CloseAll also uses it to post its own message.
    ''' </summary>
    Public Sub gSC_main_LogEntry(ByVal entry As String) Handles gSC_main.LogEntry
        LogQ.Enqueue(entry)
    End Sub
    ''' <summary>
    ''' An entry may hold several CRLF-separated lines. Each line has three fields separated by
    ''' "~!~": time, title and message. Lines go to the log view while memory logging is on, or
    ''' during startup or shutdown. Balloon tips are decided separately, further down.
    ''' </summary>
    Public Sub LocalLogEntry(ByVal entry As String)
        Dim strSubs() As String
        Dim strSplit() As String
        Dim hasError As Boolean
        Dim hasWarning As Boolean
        Dim hasUpdate As Boolean
        Try
            ' bStartupDone latches True once gSC_main exists and reports that it has finished
            ' loading. Nothing here sets it back to False. Any exception while checking just
            ' leaves it unchanged.
            If bStartupDone = False Then
                If Not gSC_main Is Nothing Then
                    If gSC_main.IsLoading = False Then
                        bStartupDone = True
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Dim i As Integer
        Try
            If entry <> "" Then
                ' Startup and shutdown messages are always shown, even when gLogMemEnabled is
                ' False.
                If (gLogMemEnabled = True) Or (bStartupDone = False) Or (bShuttingDown = True) Then
                    Try
                        strSubs = Split(entry, vbCrLf)
                        For i = 0 To UBound(strSubs)
                            If strSubs(i) <> "" Then
                                ' row flips between its two values for each non-empty line shown.
                                ' Blank lines are skipped and do not flip it.
                                row = row Xor 1
                                hasWarning = False
                                hasError = False
                                hasUpdate = False
                                strSubs(i) = Replace(strSubs(i), vbCr, "")
                                strSubs(i) = Replace(strSubs(i), vbLf, "")
                                ' For example, "12:00~!~Startup~!~Ready" gives strSplit(0) =
                                ' "12:00", strSplit(1) = "Startup" and strSplit(2) = "Ready". A
                                ' line with fewer than two separators throws on strSplit(2). That
                                ' exception is caught at the outer handler, which drops the rest
                                ' of the entry's lines and skips BottomOut.
                                strSplit = Split(strSubs(i), "~!~")
                                ' Error and warning are checked in both the title and the message,
                                ' but updater only in the title. A line can be flagged as more
                                ' than one kind.
                                If CheckLogError(strSplit(1)) Or CheckLogError(strSplit(2)) Then hasError = True
                                If CheckLogWarning(strSplit(1)) Or CheckLogWarning(strSplit(2)) Then hasWarning = True
                                If CheckLogUpdater(strSplit(1)) Then hasUpdate = True
                                ' The title is cut to 18 characters only after it has been
                                ' classified, so words past that point still count.
                                If strSplit(1).Length > 18 Then strSplit(1) = Strings.Left(strSplit(1), 18)

                                ' lCharCount grows by the shown lengths of the three fields, using
                                ' the title after truncation. CheckLogViewSize then runs before
                                ' each row is added.
                                lCharCount = lCharCount + strSplit(0).Length + strSplit(1).Length + strSplit(2).Length
                                'Do the time strSplit(0) and title strSplit(1) on the 1st line
                                'Then put the strSplit(2) on the second line
                                CheckLogViewSize()
                                ' A failure adding one row is logged and the loop goes on to the
                                ' next line.
                                Try
                                    AddLogEntry(hasError, hasWarning, hasUpdate, strSplit(0), strSplit(1), strSplit(2))
                                Catch ex As Exception
                                    WriteMonLocal("Error", "LogEntry Add/Insert: " & ex.Message)
                                End Try
                            End If
                        Next i
                        ' BottomOut runs once, after all lines of the entry have been added, and
                        ' only when bTopDown is set.
                        If bTopDown = True Then
                            BottomOut()
                        End If
                    Catch ex As Exception
                        WriteMonLocal("Error", "LogEntry Append error " & Err.Number.ToString & ", " & ex.Message & " at source " & ex.Source)
                    End Try
                End If
                ' Balloon tips do not depend on gLogMemEnabled, but they are suppressed while
                ' gLoading is set. Each non-empty line gets its own 4000 ms tip. Only the title
                ' decides the icon, errors take priority over warnings, and updater lines use the
                ' Info icon.
                If gLoading = False And gLogToBalloon = True And NotifyIcon1.Visible = True Then
                    'need to do balloon tips
                    strSubs = Split(entry, vbCrLf)
                    For i = 0 To UBound(strSubs)
                        If strSubs(i) <> "" Then
                            strSplit = Split(strSubs(i), "~!~")
                            If CheckLogError(strSplit(1)) Then
                                NotifyIcon1.ShowBalloonTip(4000, "BravoBex Log Entry", strSplit(2) & vbCrLf, ToolTipIcon.Error)
                            ElseIf CheckLogWarning(strSplit(1)) Then
                                NotifyIcon1.ShowBalloonTip(4000, "BravoBex Log Entry", strSplit(2) & vbCrLf, ToolTipIcon.Warning)
                            Else
                                NotifyIcon1.ShowBalloonTip(4000, "BravoBex Log Entry", strSplit(2) & vbCrLf, ToolTipIcon.Info)
                            End If
                        End If
                    Next i
                End If
            End If
        Catch ex As Exception
            WriteMonLocal("Error", "LogEntry error " & Err.Number.ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Matches "error" as a whole word in the trimmed, lowercased text. For example, "Plugin error"
    ''' and "error 5" match, but "errors found" and "error." on its own do not. If sLog is Nothing,
    ''' Resume Next skips the failed assignment, sTemp stays "", and the result is False.
    ''' </summary>
    Private Function CheckLogError(ByVal sLog As String) As Boolean
        On Error Resume Next
        Dim sTemp As String
        sTemp = ""
        sTemp = sLog.Trim.ToLower
        If sTemp = "error" Then
            Return True
        ElseIf InStr(sTemp, " error ") > 0 Then
            Return True
        ElseIf sTemp.StartsWith("error ") Then
            Return True
        ElseIf sTemp.EndsWith(" error") Then
            Return True
        ElseIf sTemp.EndsWith(" error.") Then
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Uses the same whole-word rules as CheckLogError, applied to "warning". For example, "Low
    ''' battery warning." matches but "warnings" does not.
    ''' </summary>
    Private Function CheckLogWarning(ByVal sLog As String) As Boolean
        On Error Resume Next
        Dim sTemp As String
        sTemp = ""
        sTemp = sLog.Trim.ToLower
        If sTemp = "warning" Then
            Return True
        ElseIf InStr(sTemp, " warning ") > 0 Then
            Return True
        ElseIf sTemp.StartsWith("warning ") Then
            Return True
        ElseIf sTemp.EndsWith(" warning") Then
            Return True
        ElseIf sTemp.EndsWith(" warning.") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Uses the same whole-word rules again, for "updater". LocalLogEntry applies it only to the
    ''' title field.
    ''' </summary>
    Private Function CheckLogUpdater(ByVal sLog As String) As Boolean
        On Error Resume Next
        Dim sTemp As String
        sTemp = ""
        sTemp = sLog.Trim.ToLower
        If sTemp = "updater" Then
            Return True
        ElseIf InStr(sTemp, " updater ") > 0 Then
            Return True
        ElseIf sTemp.StartsWith("updater ") Then
            Return True
        ElseIf sTemp.EndsWith(" updater") Then
            Return True
        ElseIf sTemp.EndsWith(" updater.") Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Saves the window bounds, then shuts down in one of two ways. Without an installed service,
    ''' it stops gSC_main and waits for it to finish. With a running service, it posts a notice,
    ''' waits about four seconds and disconnects. With a service installed but not running, it goes
    ''' straight to End. Every path, including errors, ends the process.
    ''' </summary>
    Private Sub CloseAll()
        Dim shutdown As Boolean
        Dim ticks As Long
        Try
            ' Disables the File menu so it cannot start other work while shutdown proceeds.
            MenuFile.Enabled = False
            ' Minimized or maximized bounds are not saved, so the last Normal bounds are kept.
            If Me.WindowState = FormWindowState.Normal Then
                lMainTop = Me.Top
                lMainLeft = Me.Left
                lMainWidth = Me.Width
                lMainHeight = Me.Height
                SaveINISetting("Settings", "MainLeft", lMainLeft.ToString, "")
                SaveINISetting("Settings", "MainTop", lMainTop.ToString, "")
                SaveINISetting("Settings", "MainWidth", lMainWidth.ToString, "")
                SaveINISetting("Settings", "MainHeight", lMainHeight.ToString, "")
            End If
            If gServiceInstalled = False Then
                UpdateStatusBar("Shut down in progress...please wait....")
                ' bShuttingDown is set before ShutDown, so LocalLogEntry keeps showing shutdown
                ' messages even when gLogMemEnabled is off.
                bShuttingDown = True
                gSC_main.ShutDown()
                ticks = 0
                Do
                    ' Pumping messages between 50 ms sleeps keeps the form painting and handling
                    ' events while the wait goes on. The loop ends only when shutdown is seen as
                    ' complete.
                    System.Windows.Forms.Application.DoEvents()
                    System.Threading.Thread.Sleep(50)
                    System.Windows.Forms.Application.DoEvents()
                    Try
                        shutdown = gSC_main.gShutDownComplete
                    Catch ex As Exception
                        ' If the flag cannot be read, shutdown is treated as complete so the loop
                        ' cannot hang on that exception.
                        shutdown = True
                    End Try
                    If shutdown Then Exit Do
                Loop
            Else
                If ServiceStatus.ToLower() = "running" Then
                    ClearLog_Click()
                    ' The "-~!~-~!~" prefix supplies "-" as both the time and the title, so the
                    ' text matches the three-field format that LocalLogEntry splits.
                    gSC_main_LogEntry("-~!~-~!~BravoBex will continue to run as a service after you exit this application")
                    Dim sleep As Integer
                    sleep = 0
                    ' Runs 400 passes of 10 ms sleeps, plus the time spent in DoEvents, so the
                    ' notice stays visible for at least four seconds before disconnecting.
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        System.Threading.Thread.Sleep(10)
                        sleep = sleep + 10
                    Loop Until sleep >= 4000

                    DisconnectNow()
                End If
            End If
            ' The tray icon is disposed before End, because End stops the process without running
            ' normal form cleanup.
            NotifyIcon1.Dispose()
            End
        Catch ex As Exception
            End
        End Try
    End Sub

    ''' <summary>
    ''' Minimizing hides the form to the tray only when gMinimizeToSystemTray is set and loading has
    ''' finished. The View Event Log tray item brings it back.
    ''' </summary>
    Private Sub HS_main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized And gMinimizeToSystemTray Then
            If gLoading = False Then Me.Hide()
        End If
    End Sub

#Region "iplugin"
    ''' <summary>
    ''' gSC_main may raise HSAddMenu from another thread, so the menu change is sent to the form's
    ''' thread through Invoke.
    ''' </summary>
    Public Sub AddPluginMenu(ByVal pi_name As String, ByVal mName As String) Handles gSC_main.HSAddMenu
        If Me.InvokeRequired Then
            ' Call the local method on the thread that created the form, this time to update the plugin menus.
            Me.Invoke(New AddPluginMenuDelegate(AddressOf AddPluginMenuLocal), New Object() {pi_name, mName})
        Else
            ' This will run on the same thread where the form was created. Can change GUI directly.
            AddPluginMenuLocal(pi_name, mName)
        End If
    End Sub
    ''' <summary>
    ''' Reuses the slot whose Text already equals pi_name, or else takes the first slot with empty
    ''' Text. If no slot is free, the request is dropped silently. InsertMenuItem gets a zero-based
    ''' slot index, with pi_name as both the caption and the last argument. For example, if slots 1
    ''' to 3 are taken and slot 4 is empty, a new name gives N = 4 and InsertMenuItem(3, ...).
    ''' </summary>
    Public Sub AddPluginMenuLocal(ByVal pi_name As String, ByVal mName As String)
        On Error Resume Next
        If bNotLocal Then Exit Sub
        Dim bPre As Boolean
        Dim N As Int16
        Dim idx As Int16
        bPre = False
        idx = -1
        If MnuPlug01.Text = pi_name Then
            idx = 1
        ElseIf MnuPlug02.Text = pi_name Then
            idx = 2
        ElseIf MnuPlug03.Text = pi_name Then
            idx = 3
        ElseIf MnuPlug04.Text = pi_name Then
            idx = 4
        ElseIf MnuPlug05.Text = pi_name Then
            idx = 5
        ElseIf MnuPlug06.Text = pi_name Then
            idx = 6
        ElseIf MnuPlug07.Text = pi_name Then
            idx = 7
        ElseIf MnuPlug08.Text = pi_name Then
            idx = 8
        ElseIf MnuPlug09.Text = pi_name Then
            idx = 9
        ElseIf MnuPlug10.Text = pi_name Then
            idx = 10
        ElseIf MnuPlug11.Text = pi_name Then
            idx = 11
        End If
        ' idx is either -1 or a value from 1 to 11, so this test only asks whether a matching slot
        ' was found.
        If (idx > 0) And (idx < 12) Then
            bPre = True
        End If

        N = -1
        If MnuPlug01.Text = "" Then
            N = 1
        ElseIf MnuPlug02.Text = "" Then
            N = 2
        ElseIf MnuPlug03.Text = "" Then
            N = 3
        ElseIf MnuPlug04.Text = "" Then
            N = 4
        ElseIf MnuPlug05.Text = "" Then
            N = 5
        ElseIf MnuPlug06.Text = "" Then
            N = 6
        ElseIf MnuPlug07.Text = "" Then
            N = 7
        ElseIf MnuPlug08.Text = "" Then
            N = 8
        ElseIf MnuPlug09.Text = "" Then
            N = 9
        ElseIf MnuPlug10.Text = "" Then
            N = 10
        ElseIf MnuPlug11.Text = "" Then
            N = 11
        End If

        If Not bPre Then
            If N = -1 Then
                Exit Sub
            Else
                InsertMenuItem(N - 1, pi_name, mName, pi_name)
            End If
        Else
            InsertMenuItem(idx - 1, pi_name, mName, pi_name)
        End If

    End Sub
    ''' <summary>
    ''' Raised for the variant whose caption differs from the plugin name. It is marshaled to the
    ''' form's thread the same way as AddPluginMenu.
    ''' </summary>
    Public Sub AddPluginMenuEx(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String) Handles gSC_main.HSAddMenuEx
        If Me.InvokeRequired Then
            ' Call the local method on the thread that created the form, this time to update the plugin menus.
            Me.Invoke(New AddPluginMenuExDelegate(AddressOf AddPluginMenuExLocal), New Object() {pi_name, mName, disp_string})
        Else
            ' This will run on the same thread where the form was created. Can change GUI directly.
            AddPluginMenuExLocal(pi_name, mName, disp_string)
        End If
    End Sub
    ''' <summary>
    ''' Uses the same slot search as AddPluginMenuLocal, but matches and displays disp_string and
    ''' passes pi_name only as the last argument. Two plugins with the same display string therefore
    ''' share one slot. Removal later looks up slots through mnuItemTags, not through the caption.
    ''' </summary>
    Public Sub AddPluginMenuExLocal(ByVal pi_name As String, ByVal mName As String, ByVal disp_string As String)
        On Error Resume Next
        If bNotLocal Then Exit Sub
        Dim bPre As Boolean
        Dim N As Int16
        Dim idx As Int16
        bPre = False
        idx = -1
        If MnuPlug01.Text = disp_string Then
            idx = 1
        ElseIf MnuPlug02.Text = disp_string Then
            idx = 2
        ElseIf MnuPlug03.Text = disp_string Then
            idx = 3
        ElseIf MnuPlug04.Text = disp_string Then
            idx = 4
        ElseIf MnuPlug05.Text = disp_string Then
            idx = 5
        ElseIf MnuPlug06.Text = disp_string Then
            idx = 6
        ElseIf MnuPlug07.Text = disp_string Then
            idx = 7
        ElseIf MnuPlug08.Text = disp_string Then
            idx = 8
        ElseIf MnuPlug09.Text = disp_string Then
            idx = 9
        ElseIf MnuPlug10.Text = disp_string Then
            idx = 10
        ElseIf MnuPlug11.Text = disp_string Then
            idx = 11
        End If
        If (idx > 0) And (idx < 12) Then
            bPre = True
        End If
        N = -1
        If MnuPlug01.Text = "" Then
            N = 1
        ElseIf MnuPlug02.Text = "" Then
            N = 2
        ElseIf MnuPlug03.Text = "" Then
            N = 3
        ElseIf MnuPlug04.Text = "" Then
            N = 4
        ElseIf MnuPlug05.Text = "" Then
            N = 5
        ElseIf MnuPlug06.Text = "" Then
            N = 6
        ElseIf MnuPlug07.Text = "" Then
            N = 7
        ElseIf MnuPlug08.Text = "" Then
            N = 8
        ElseIf MnuPlug09.Text = "" Then
            N = 9
        ElseIf MnuPlug10.Text = "" Then
            N = 10
        ElseIf MnuPlug11.Text = "" Then
            N = 11
        End If

        If Not bPre Then
            If N = -1 Then
                Exit Sub
            Else
                InsertMenuItem(N - 1, disp_string, mName, pi_name)
            End If
        Else
            InsertMenuItem(idx - 1, disp_string, mName, pi_name)
        End If


    End Sub
    ''' <summary>
    ''' RemoveAllPluginMenus is marshaled to the form's thread in the same way as the add handlers.
    ''' </summary>
    Public Sub RemoveAllPluginMenus(ByVal pi_name As String) Handles gSC_main.HSRemoveMenu
        If Me.InvokeRequired Then
            ' Call the local method on the thread that created the form, this time to update the plugin menus.
            Me.Invoke(New RemoveAllPluginMenusDelegate(AddressOf RemoveAllPluginMenusLocal), New Object() {pi_name})
        Else
            ' This will run on the same thread where the form was created. Can change GUI directly.
            RemoveAllPluginMenusLocal(pi_name)
        End If
    End Sub
    ''' <summary>
    ''' Clears only the first slot whose tag equals pi_name: its drop-down items, caption, tag and
    ''' visibility. The empty caption lets the add methods' empty-slot search reuse that slot.
    ''' mnuItemTags is zero-based, so index 0 belongs to MnuPlug01.
    ''' </summary>
    Public Sub RemoveAllPluginMenusLocal(ByVal pi_name As String)
        On Error Resume Next
        If bNotLocal Then Exit Sub
        Dim idx As Integer
        Dim bPre As Boolean
        bPre = False
        ' If no tag matches, the loop leaves idx at 11, but bPre is still False, so the method
        ' returns before the Select.
        For idx = 0 To 10
            If mnuItemTags(idx) = pi_name Then
                bPre = True
                Exit For
            End If
        Next idx
        If Not bPre Then Exit Sub
        Select Case idx
            Case 0
                MnuPlug01.DropDownItems.Clear()
                MnuPlug01.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug01.Visible = False
            Case 1
                MnuPlug02.DropDownItems.Clear()
                MnuPlug02.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug02.Visible = False
            Case 2
                MnuPlug03.DropDownItems.Clear()
                MnuPlug03.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug03.Visible = False
            Case 3
                MnuPlug04.DropDownItems.Clear()
                MnuPlug04.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug04.Visible = False
            Case 4
                MnuPlug05.DropDownItems.Clear()
                MnuPlug05.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug05.Visible = False
            Case 5
                MnuPlug06.DropDownItems.Clear()
                MnuPlug06.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug06.Visible = False
            Case 6
                MnuPlug07.DropDownItems.Clear()
                MnuPlug07.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug07.Visible = False
            Case 7
                MnuPlug08.DropDownItems.Clear()
                MnuPlug08.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug08.Visible = False
            Case 8
                MnuPlug09.DropDownItems.Clear()
                MnuPlug09.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug09.Visible = False
            Case 9
                MnuPlug10.DropDownItems.Clear()
                MnuPlug10.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug10.Visible = False
            Case 10
                MnuPlug11.DropDownItems.Clear()
                MnuPlug11.Text = ""
                mnuItemTags(idx) = ""
                MnuPlug11.Visible = False
        End Select
    End Sub

    ''' <summary>
    ''' Runs on both Click and DropDownOpened. mnuClickIndex and mnuClickName therefore describe the
    ''' slot whose drop-down opened most recently, before any of its sub-items can be clicked. The
    ''' index is zero-based, so MnuPlug01 is 0.
    ''' </summary>
    Private Sub mnuPlug01_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug01.Click, MnuPlug01.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 0
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug02_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug02.Click, MnuPlug02.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 1
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug03_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug03.Click, MnuPlug03.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 2
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug04_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug04.Click, MnuPlug04.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 3
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug05_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug05.Click, MnuPlug05.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 4
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug06_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug06.Click, MnuPlug06.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 5
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug07_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug07.Click, MnuPlug07.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 6
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug08_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug08.Click, MnuPlug08.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 7
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug09_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug09.Click, MnuPlug09.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 8
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    Private Sub mnuPlug10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug10.Click, MnuPlug10.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 9
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
    ''' <summary>
    ''' Follows the same pattern as the other slot handlers. MnuPlug11 maps to index 10, the last
    ''' entry that RemoveAllPluginMenusLocal searches.
    ''' </summary>
    Private Sub mnuPlug11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MnuPlug11.Click, MnuPlug11.DropDownOpened
        On Error Resume Next
        mnuClickIndex = 10
        mnuClickName = mnuItemTags(mnuClickIndex)
    End Sub
#End Region

End Class
