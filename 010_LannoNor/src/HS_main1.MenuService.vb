' Lets the main window act as a remoting client and callback receiver for a background Windows
' service, and handles the window's menus and log pane. ConnectToService publishes this form to
' the service and gets a proxy in gSC_main, which most menu handlers go through. The service calls
' back through InsertMenuItem and BottomOut to add plug-in menus and scroll the log. A timer polls
' the service state and finishes connecting or disconnecting after the Start, Stop or Restart
' menus set the ConnectWhenRunning or DisconnectWhenStopped flag. Browser pages open on a
' background thread, with the address built from the service's web settings.
Imports System.Threading
Imports Scheduler.clsDeviceEnumeration
Imports Scheduler.clsVarEnumeration
Imports Scheduler.clsEventEnumeration
Imports System.Web

Partial Class HS_main1
    Inherits System.Windows.Forms.Form
    Implements Scheduler.IAdminMessageReceiver

    ''' <summary>
    ''' Maps slot index 0 to 10 onto the eleven plug-in menus MnuPlug01 to MnuPlug11, and ignores
    ''' any other index. Each call shows that menu, renames it and adds one more entry, so repeated
    ''' calls for a slot add entries while mnuItemTags(index) keeps only the last tag. Every entry's
    ''' click goes to MenuSelect.
    ''' </summary>
    Sub InsertMenuItem(ByVal index As Integer, ByVal pi_name As String, ByVal mName As String, ByVal TagName As String) Implements Scheduler.IAdminMessageReceiver.InsertMenuItem
        Try
            Select Case index
                Case 0
                    MnuPlug01.Visible = True
                    MnuPlug01.Text = pi_name
                    MnuPlug01.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 1
                    MnuPlug02.Visible = True
                    MnuPlug02.Text = pi_name
                    MnuPlug02.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 2
                    MnuPlug03.Visible = True
                    MnuPlug03.Text = pi_name
                    MnuPlug03.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 3
                    MnuPlug04.Visible = True
                    MnuPlug04.Text = pi_name
                    MnuPlug04.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 4
                    MnuPlug05.Visible = True
                    MnuPlug05.Text = pi_name
                    MnuPlug05.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 5
                    MnuPlug06.Visible = True
                    MnuPlug06.Text = pi_name
                    MnuPlug06.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 6
                    MnuPlug07.Visible = True
                    MnuPlug07.Text = pi_name
                    MnuPlug07.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 7
                    MnuPlug08.Visible = True
                    MnuPlug08.Text = pi_name
                    MnuPlug08.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 8
                    MnuPlug09.Visible = True
                    MnuPlug09.Text = pi_name
                    MnuPlug09.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 9
                    MnuPlug10.Visible = True
                    MnuPlug10.Text = pi_name
                    MnuPlug10.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
                Case 10
                    MnuPlug11.Visible = True
                    MnuPlug11.Text = pi_name
                    MnuPlug11.DropDownItems.Add(mName, Nothing, AddressOf MenuSelect)
                    mnuItemTags(index) = TagName
            End Select

        Catch ex As Exception
            ' Err.Number is read here together with the exception, so the message shows both.
            MsgBox("InsertMenuItem error " & Err.Number.ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles clicks on every plug-in menu entry that InsertMenuItem adds, and passes the clicked
    ''' entry's text to the service.
    ''' </summary>
    Private Sub MenuSelect(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim menuprog As ToolStripMenuItem
            menuprog = CType(sender, System.Windows.Forms.ToolStripMenuItem)
            ' The cast comes first, so a sender that is not a menu item is logged even when the
            ' window is not on the service's host. When bNotLocal is set, clicks do nothing.
            If bNotLocal Then Exit Sub
            ' mnuClickName is passed as it stands and is not set in this method.
            gSC_main.SC_SelectMenu(mnuClickName, menuprog.Text)
        Catch ex As Exception
            WriteMonLocal("Error", "Selecting plug-in menu: " & ex.Message)
        End Try
    End Sub

    Private Sub ctxMenuClearLog(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ClearLog_Click()
    End Sub

    ''' <summary>
    ''' Copies the selected log rows to the clipboard, one line per row, as its first three columns
    ''' joined by " - ".
    ''' </summary>
    Private Sub ctxMenuCopy(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim param As Integer
        ' Cleared before and after use, so text from an earlier copy never leaks into this one.
        sLogSelectedText = ""
        Try
            Dim selcol As ListView.SelectedListViewItemCollection

            selcol = ListView.SelectedItems
            If selcol.Count > 0 Then
                For param = 0 To selcol.Count - 1
                    sLogSelectedText &= selcol.Item(param).SubItems(0).Text & " - " & selcol.Item(param).SubItems(1).Text & " - " & selcol.Item(param).SubItems(2).Text & vbCrLf
                Next
            End If
            ' Nothing is selected, so nothing is copied and the clipboard keeps its contents.
            If sLogSelectedText = "" Then
                MsgBox("Select something first.")
                Exit Sub
            End If
            Clipboard.SetDataObject(sLogSelectedText)
            sLogSelectedText = ""
        Catch ex As Exception
            MsgBox("ctxMenuCopy error " & Err.Number.ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a file name and saves the current configuration database there through the service,
    ''' then shows the service's reply.
    ''' </summary>
    Private Sub SubMenuSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuSaveAs.Click

        Dim returned_str As String = ""

        Try
            With SaveFileDialog1
                .AddExtension = True
                .CheckPathExists = True
                .DefaultExt = "mdb"
                .FileName = "BravoBex"
                .Filter = "BravoBex 2.x Database (MDB)|*.mdb"
                .FilterIndex = 0
                .InitialDirectory = gEXEPath & "\config"
                .OverwritePrompt = True
                .Title = "BravoBex Configuration - Save to File..."
                .ValidateNames = True
            End With
            If SaveFileDialog1.ShowDialog() = DialogResult.OK Then
                ' The old file is deleted first only when it exists and its last four characters
                ' are ".mdb" in any case. For "C:\a.mdb", of length 8, Mid from position 5 gives
                ' ".mdb".
                If System.IO.File.Exists(SaveFileDialog1.FileName) And Mid$(SaveFileDialog1.FileName, Len(SaveFileDialog1.FileName) - 3).ToLower = ".mdb" Then
                    System.IO.File.Delete(SaveFileDialog1.FileName)
                End If
                returned_str = gSC_main.SaveAsConfigDB(SaveFileDialog1.FileName)
                MsgBox(returned_str, MsgBoxStyle.Information, "Save Configuration")
            End If

            ' The title is rebuilt from the INI "configfile" setting, whether or not the save ran
            ' or the dialog was cancelled.
            Form.ActiveForm.Text = "BravoBex - " & GetINISetting("Settings", "configfile", "", "")

        Catch ex As Exception
            MsgBox("Error saving configuration: " & ex.Message, MsgBoxStyle.Exclamation, "Save Configuration")
        End Try

    End Sub


    ''' <summary>
    ''' Opens a database or older XML configuration through the service. On success it opens the
    ''' /stat page, and in every case it resets the title from the INI setting.
    ''' </summary>
    Private Sub SubMenuOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuOpen.Click
        Dim returned_str As String
        returned_str = ""

        Dim configfile As String = ""
        configfile = ""

        Try
            With OpenFileDialog1
                .AddExtension = True
                .CheckPathExists = True
                .DefaultExt = ".mdb"
                .FileName = "BravoBex"
                .Filter = "BravoBex 2.x Database (MDB)|*.mdb|BravoBex 1.6 Configuration (XML)|*.xml"
                .FilterIndex = 0
                .InitialDirectory = gEXEPath & "\config"
                .Title = "BravoBex Configuration - Database to open..."
                .ValidateNames = True
            End With
            If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
                returned_str = gSC_main.OpenConfig(OpenFileDialog1.FileName)
                ' Success is known only by an exact match with this reply text, so any other
                ' wording from the service counts as a failure.
                If returned_str <> "Configuration Loaded Successfully." Then
                    MsgBox("Error loading configuration: " & returned_str, MsgBoxStyle.Exclamation, "Load Configuration Failed.")
                Else
                    LaunchBrowser("/stat")
                End If
            End If
            configfile = GetINISetting("Settings", "configfile", "", "")
            ' With no configured file, the title shows the bare application name.
            If String.IsNullOrEmpty(configfile) Then
                Me.Text = "BravoBex"
            Else
                Me.Text = "BravoBex - " & configfile
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Merges the devices and events from a chosen database into the running configuration after
    ''' asking the user to confirm.
    ''' </summary>
    Private Sub SubMenuImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuImport.Click
        Dim retVal As Integer
        Dim dbok As Boolean

        With OpenFileDialog1
            .AddExtension = True
            .CheckPathExists = True
            .DefaultExt = ".mdb"
            .FileName = "BravoBex"
            .Filter = "BravoBex 2.x Database (MDB)|*.mdb"
            .FilterIndex = 0
            .InitialDirectory = gEXEPath & "\config"
            .Title = "BravoBex Configuration - Database to Import..."
            .ValidateNames = True
        End With
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then

            retVal = MsgBox("Are you sure?  All devices and events in the file " & vbCrLf & OpenFileDialog1.FileName & vbCrLf & " will be imported into the current system configuration.", MsgBoxStyle.YesNoCancel, "Confirm Database Import")
            ' Only Yes goes on. No and Cancel both leave the configuration unchanged.
            If retVal = vbYes Then
                dbok = gSC_main.ImportDB(OpenFileDialog1.FileName)
                If dbok = False Then
                    MsgBox("Import failed.  See the BravoBex log for more information.", MsgBoxStyle.Critical, "Database Import")
                End If
            End If
        End If
    End Sub

    Private Sub SubMenuInfraredSignals_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuInfraredSignals.Click
        LaunchBrowser("/irsg")
    End Sub

    ''' <summary>
    ''' Opens a page of the service's web interface. When gUseIEBrowser is set, it starts the
    ''' browser found by IEAppPath with "-new". Otherwise it passes the address to LaunchApp as the
    ''' file, so the system's default handler opens it.
    ''' </summary>
    Private Sub LaunchBrowser(ByVal url As String)
        If gUseIEBrowser Then
            LaunchApp(IEAppPath, "-new " & BuildBaseURL() & url)
        Else
            LaunchApp(BuildBaseURL() & url)
        End If
    End Sub

    ''' <summary>
    ''' Builds the scheme, host and optional port of the web interface, with no trailing slash, so
    ''' callers can append a path such as "/stat".
    ''' </summary>
    Private Function BuildBaseURL() As String
        Dim portnum As String
        Dim config_IPHost As String
        Dim config_BindIPAddress As String

        portnum = ""
        config_BindIPAddress = ""
        config_IPHost = ""

        Try
            ' A failure to read the host setting is not fatal. It leaves an empty host, which
            ' later selects localhost.
            config_IPHost = gSC_main.IPHost

        Catch
            config_IPHost = ""
        End Try
        Try
            config_BindIPAddress = gSC_main.ServerIPBind
            portnum = ""
            ' Port 80 is left out of the address. Port 8080 gives ":8080".
            If gSC_main.ServerPort <> 80 Then
                portnum = ":" & gSC_main.ServerPort
            End If

            If config_BindIPAddress = "0.0.0.0" Then
                'ip bind all.  Use the host address from the webserver settings.
                If String.IsNullOrEmpty(config_IPHost) OrElse Not config_IPHost.Contains(".") Then
                    'no static IP set, default to the loopback IP
                    BuildBaseURL = "http://localhost" & portnum
                Else
                    'use the static IP setting from the web configuration screen.
                    BuildBaseURL = "http://" & config_IPHost.Trim & portnum
                End If
            Else
                'use the bind address
                BuildBaseURL = "http://" & config_BindIPAddress & portnum
            End If

        Catch ex As Exception
            MsgBox("BuildBaseURL error " & Err.Number.ToString & ", " & ex.Message)
            ' On any error the function returns the text "Error" instead of an address.
            GoTo asdf
        End Try

        ' Leaves the function with the address already set, so the error label below is reached
        ' only through the GoTo.
        Exit Function

asdf:
        BuildBaseURL = "Error"
    End Function

    Private Sub SubMenuDevices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuDevices.Click
        LaunchBrowser("/stat")
    End Sub

    Private Sub SubMenuEvents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuEvents.Click
        LaunchBrowser("/tope")
    End Sub


    Private Sub LicensesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LicensesToolStripMenuItem1.Click
        LaunchBrowser("/hslf")
    End Sub

    Private Sub SubMenuContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuContents.Click
        LaunchBrowser("/help")
    End Sub

    Private Sub SubMenuUpdates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuUpdates.Click
        LaunchBrowser("/updater/updater.aspx")
    End Sub

    Private Sub SubMenuSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuSetup.Click
        LaunchBrowser("/conf")
    End Sub

    ''' <summary>
    ''' Calls KillSentry and then CloseAll, in that order.
    ''' </summary>
    Private Sub SubMenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuExit.Click
        KillSentry()
        CloseAll()
    End Sub

    ''' <summary>
    ''' Reads the default value of the App Paths registry entry for the browser executable. Any
    ''' failure, including a missing key, which makes OpenSubKey return Nothing, gives an empty
    ''' string.
    ''' </summary>
    Function IEPath() As String
        Const RegPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\IEXPLORE.EXE"
        Dim RegKey As Microsoft.Win32.RegistryKey

        Try
            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(RegPath, False)
            IEPath = RegKey.GetValue("")

        Catch
            IEPath = ""

        End Try
    End Function

    Public Function GTS() As String
        ' A timestamp down to ten-thousandths of a second. LaunchApp uses it to make each launcher
        ' thread's name distinct.
        GTS = Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff")
    End Function

    ''' <summary>
    ''' Starts the program on its own below-normal-priority thread, so a slow start does not block
    ''' the user interface. The fields of the clsLaunchApp instance are set before Start, so the
    ''' thread sees them. Errors while creating the thread are swallowed.
    ''' </summary>
    Function LaunchApp(ByVal file As String, Optional ByVal params As String = "", Optional ByVal directory As String = "") As Integer
        Try
            Dim appThread As System.Threading.Thread
            Dim launcher As New clsLaunchApp()
            appThread = New Thread(AddressOf launcher.LaunchAppThread)
            launcher.file = file
            launcher.params = params
            launcher.directory = directory
            appThread.Name = "(System)_" & GTS() & "_HS LaunchApp"
            appThread.Priority = ThreadPriority.BelowNormal
            ' The new thread uses the caller's culture, so culture-dependent formatting on it
            ' matches the user interface thread.
            appThread.CurrentCulture = Thread.CurrentThread.CurrentCulture
            appThread.Start()
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Resets lCharCount along with the items, because CheckLogViewSize trims the list by that
    ''' counter.
    ''' </summary>
    Private Sub ClearLog_Click()
        ListView.Items.Clear()
        lCharCount = 0
    End Sub

    ' CAUTION! DO NOT USE WriteMonLocal in this routine.  Infinite loop occurs.
    Private Sub WriteLogLocal(ByVal txt As String)
        ' Appends one line of text to the local log file in the program folder, or in its Logs
        ' subfolder when the INI setting gLogDir is true.
        Dim mFilename As String = ""
        Dim CleanFR As Integer
        Dim LogDirFlag As Boolean = False

        ' The log name is resolved once and cached in gLogName, so later calls skip the INI
        ' lookup.
        If Len(gLogName) = 0 Then
            gLogName = Trim(GetINISetting("Settings", "gLogName", "BRAVOBEX.LOG"))
            ' Only ah.log and bravobex.log are accepted, in any case. Any other name falls back to
            ' BravoBex.LOG, which is the same file as bravobex.log on Windows.
            If LCase(gLogName) <> "ah.log" And LCase(gLogName) <> "bravobex.log" Then gLogName = "BravoBex.LOG"
        End If
        ' The INI text is converted to Boolean, so the default "False" means the program folder.
        LogDirFlag = Trim(GetINISetting("Settings", "gLogDir", "False"))

        If LogDirFlag Then
            If Not System.IO.Directory.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "Logs") Then
                System.IO.Directory.CreateDirectory(System.AppDomain.CurrentDomain.BaseDirectory & "Logs")
            End If
        End If
        If LogDirFlag Then
            mFilename = System.AppDomain.CurrentDomain.BaseDirectory & "Logs\" & gLogName
        Else
            mFilename = System.AppDomain.CurrentDomain.BaseDirectory & gLogName
        End If

        ' FreeFile gives a file number not in use. The file is closed again on both the success
        ' and the error path, so the number is released.
        CleanFR = FreeFile()
        Try
            ' Shared append mode lets other writers keep the same file open.
            FileOpen(CleanFR, mFilename, OpenMode.Append, OpenAccess.Default, OpenShare.Shared)
            Print(CleanFR, txt)
            FileClose(CleanFR)
        Catch ex As Exception
            FileClose(CleanFR)
        End Try

    End Sub

    ''' <summary>
    ''' Formats one log line as time, type and message separated by "~!~", and passes it to
    ''' WriteLogLocal. Errors are ignored, so logging never throws back into the caller.
    ''' </summary>
    Sub WriteMonLocal(ByRef mtype As String, ByRef msg As String)
        Dim logstr As String = ""
        Dim MyMessage As String = ""
        On Error Resume Next
        MyMessage = msg
        ' Line breaks are stripped from the message so each entry stays on one line. The line's
        ' own vbCrLf is added after.
        MyMessage = Replace(MyMessage, vbCrLf, "")

        logstr = Now & " ~!~" & mtype & "~!~" & MyMessage & vbCrLf
        WriteLogLocal(logstr)
    End Sub

    ''' <summary>
    ''' Trims the log view until lCharCount, the total text length of all three columns, is at most
    ''' HSMaxLog. It removes the oldest entries first: index 0 when bTopDown appends new entries at
    ''' the end, and the last item when new entries are inserted at the top. Example: with HSMaxLog
    ''' 100 and lCharCount 130, removing an entry of 20, 10 and 15 characters leaves 85 and stops
    ''' the loop.
    ''' </summary>
    Sub CheckLogViewSize()
        Dim logEntry As ListViewItem
        Try
            ' CAUTION!  If you put any of these monitor calls in this procedure then there will be an infinite recursion.
            If ListView.Items.Count > 0 And HSMaxLog > 0 Then
                Do
                    If lCharCount > HSMaxLog Then
                        logEntry = New ListViewItem
                        If bTopDown Then
                            logEntry = ListView.Items.Item(0)
                            lCharCount -= logEntry.SubItems(0).Text.Length
                            lCharCount -= logEntry.SubItems(1).Text.Length
                            lCharCount -= logEntry.SubItems(2).Text.Length
                            ListView.Items.RemoveAt(0)
                        Else
                            logEntry = ListView.Items.Item(ListView.Items.Count - 1)
                            lCharCount -= logEntry.SubItems(0).Text.Length
                            lCharCount -= logEntry.SubItems(1).Text.Length
                            lCharCount -= logEntry.SubItems(2).Text.Length
                            ListView.Items.RemoveAt(ListView.Items.Count - 1)
                        End If
                    End If
                Loop While lCharCount > HSMaxLog
            End If
        Catch ex As Exception
            WriteMonLocal("Error", "LogEntry/Remove: " & ex.Message & " at " & ex.Source)
        End Try
    End Sub

    Sub SetHorizontalScroll(ByVal Amt As Integer)
    End Sub

    ' CAUTION!  If you put any of these monitor calls in this procedure then there will be an infinite recursion.
    Sub AddLogEntry(ByVal bError As Boolean, ByVal bWarn As Boolean, ByVal bUpdater As Boolean, ByVal date_time As String, ByVal info As String, ByVal msg As String)
        Try
            Dim logEntry As ListViewItem
            logEntry = New ListViewItem(date_time)
            logEntry.SubItems.Add(info)
            logEntry.SubItems.Add(msg)
            If bError Then
                logEntry.SubItems(0).ForeColor = Color.Red
                logEntry.SubItems(1).ForeColor = Color.Red
                logEntry.SubItems(2).ForeColor = Color.Red
            ElseIf bWarn Then
                logEntry.SubItems(0).ForeColor = Color.Orange
                logEntry.SubItems(1).ForeColor = Color.Orange
                logEntry.SubItems(2).ForeColor = Color.Orange
            ElseIf bUpdater Then
                logEntry.SubItems(0).ForeColor = Color.Green
                logEntry.SubItems(1).ForeColor = Color.Orange
                logEntry.SubItems(2).ForeColor = Color.Orange
            Else
                logEntry.SubItems(0).ForeColor = Color.Black
                logEntry.SubItems(1).ForeColor = Color.Black
                logEntry.SubItems(2).ForeColor = Color.Black

            End If
            ' The insert position must match the direction that CheckLogViewSize assumes when it
            ' picks the oldest row.
            If bTopDown Then
                ListView.Items.Add(logEntry)
            Else
                ListView.Items.Insert(0, logEntry)
            End If
        Catch ex As Exception
            WriteMonLocal("Error", "LogEntry Add/Insert: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the service through the receiver interface to scroll the newest row of a top-down
    ''' log into view.
    ''' </summary>
    Sub BottomOut() Implements Scheduler.IAdminMessageReceiver.BottomOut
        ListView.EnsureVisible(ListView.Items.Count - 1)
    End Sub

    ''' <summary>
    ''' Sets up the remoting channel, publishes this form so the service can call it back, and gets
    ''' the service proxy into gSC_main. It returns False if the connection fails, and the status
    ''' bar then shows why.
    ''' </summary>
    Function ConnectToService() As Boolean

        Dim options As IDictionary = New Hashtable
        ' Options passed as they stand to the channel constructor.
        options("MaxContentSize") = 500000
        options("MaxTimeSpanToReconnect") = 5000

        Try
            AddHandler Belikov.GenuineChannels.DotNetRemotingLayer.GenuineGlobalEventProvider.GenuineChannelsGlobalEvent, AddressOf HS_main1.GenuineChannelsEventHandler
            channel = New Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel(options, Nothing, Nothing)

        Catch ex As Exception
            MsgBox("Error initializing remoting: " & ex.Message)
        End Try

        Try
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(channel, False)
            ' The form is published before Connect, so the receiver object is already reachable
            ' when the service is told a client has connected.
            System.Runtime.Remoting.RemotingServices.Marshal(Me, "RemoteReceiver.rem")
            ' The service is always looked for on the loopback address at port 8739.
            gSC_main = CType(System.Activator.GetObject(GetType(Scheduler.SC_main), "gtcp://127.0.0.1:8739/admin_server.rem"), Scheduler.SC_main)

            gSC_main.Connect()
            ' Log size, web-start and browser settings are copied from the service only after
            ' Connect succeeds.
            HSMaxLog = gSC_main.MemLogSize
            gLaunchWebStartup = gSC_main.HSLaunchWebStartup
            gUseIEBrowser = gSC_main.HSUseIEBrowser

        Catch ex As Exception
            UpdateStatusBar("Service not available: " & ex.Message)
            MsgBox("Unable to connect to server: " & ex.Message)
            Return False
        End Try
        UpdateStatusBar("Connected to the BravoBex service")

        Return True
    End Function

    Private Sub DisconnectNow()
    End Sub

    ''' <summary>
    ''' Turns the event's host information into text, using "&lt;unknown&gt;" when none is given.
    ''' </summary>
    Public Shared Sub GenuineChannelsEventHandler(ByVal sender As Object, ByVal e As Belikov.GenuineChannels.DotNetRemotingLayer.GenuineEventArgs)
        Dim sHostInformation As String = ""

        If (e.HostInformation Is Nothing) Then
            sHostInformation = "<unknown>"
        Else
            sHostInformation = e.HostInformation.ToString
        End If

    End Sub

    ''' <summary>
    ''' Reports the service controller's status text. When no controller is found, it falls back to
    ''' ServiceAnswers and reports "Running" or an empty string.
    ''' </summary>
    Private Function ServiceStatus() As String
        GetServiceRef()
        If myService Is Nothing Then Return If(ServiceAnswers(), "Running", "")
        ServiceStatus = myService.Status.ToString
    End Function

    ''' <summary>
    ''' True when the service controller is found, and otherwise whatever ServiceAnswers reports.
    ''' </summary>
    Private Function ServiceInstalled() As Boolean
        GetServiceRef()
        If myService Is Nothing Then Return ServiceAnswers()
        Return True
    End Function

    ''' <summary>
    ''' Runs on each timer tick. It shows the service status and finishes a pending stop or start,
    ''' one at a time, as the flags set by the service menus ask. Each flag is cleared before its
    ''' work, so the work runs once per request.
    ''' </summary>
    Private Sub ServiceTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ServiceTimer.Elapsed
        StatusBarPanel1.Text = "Service: " & ServiceStatus()
        Dim serviceState As String = ServiceStatus().ToLower
        Dim retries As Integer
        ' During a stop, only the File menu and Exit stay usable, and opening, importing and
        ' saving are disabled.
        If Me.DisconnectWhenStopped And serviceState = "stopped" Then
            Me.DisconnectWhenStopped = False
            UpdateStatusBar("Stopping the service...")
            MenuFile.Enabled = True
            MenuView.Enabled = False
            MenuEdit.Enabled = False
            MenuTools.Enabled = False
            SubMenuExit.Enabled = True
            MenuService.Enabled = False
            MenuHelp.Enabled = False
            SubMenuOpen.Enabled = False
            SubMenuImport.Enabled = False
            SubMenuSaveAs.Enabled = False
            ' Waits up to about 60 seconds, in 100 ms steps, for the service to report shutdown,
            ' while keeping the window responsive.
            Do
                Application.DoEvents()
                Thread.Sleep(100)
                retries += 100
            Loop While Not gSC_main.IsShutdown And retries <= 60000
            DisconnectNow()
            UpdateStatusBar("Task completed")
        End If
        If Me.ConnectWhenRunning And serviceState = "running" Then
            Me.ConnectWhenRunning = False
            UpdateStatusBar("Starting the service...")
            Call ConnectToService()
            ' The host names are compared after trimming. Any difference sets bNotLocal, which
            ' makes MenuSelect ignore plug-in menu clicks.
            If Trim(gThisHost) = Trim(gSC_main.GetServerHost) Then
                bNotLocal = False
            Else
                bNotLocal = True
            End If
            MenuFile.Enabled = True
            MenuView.Enabled = True
            MenuEdit.Enabled = True
            MenuTools.Enabled = True
            SubMenuExit.Enabled = True
            MenuService.Enabled = True
            MenuHelp.Enabled = True

            SubMenuOpen.Enabled = True
            SubMenuImport.Enabled = True
            SubMenuSaveAs.Enabled = True

            UpdateStatusBar("Task completed")
        End If
    End Sub


    ''' <summary>
    ''' Finds the service controller by a case-insensitive name match and stores it in myService. It
    ''' sets myService to Nothing when no service matches.
    ''' </summary>
    Private Sub GetServiceRef()
        Dim hs As ServiceProcess.ServiceController
        Dim list As ServiceProcess.ServiceController()
        Try
            list = ServiceProcess.ServiceController.GetServices()
        Catch ex As NotImplementedException
            ' Where listing services is not implemented, an empty list is used, so the search ends
            ' with Nothing.
            list = New ServiceProcess.ServiceController() {}
        End Try
        For Each hs In list
            If hs.ServiceName.ToLower = "taltelix" Then
                myService = hs
                Exit Sub
            End If
        Next
        myService = Nothing
    End Sub

    ''' <summary>
    ''' Starts the service only if it is stopped, and sets ConnectWhenRunning so the timer connects
    ''' once it is running.
    ''' </summary>
    Private Sub SubMenuStartService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStartService.Click
        GetServiceRef()
        If myService Is Nothing Then
            MsgBox("Error starting service, is it installed?")
            Exit Sub
        End If
        If myService.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
            Try
                myService.Start()
                Me.ConnectWhenRunning = True
            Catch ex As Exception
                MsgBox("Error stopping service, is it installed? " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops the service only if it is running, and sets DisconnectWhenStopped so the timer
    ''' finishes the disconnect.
    ''' </summary>
    Private Sub SubMenuStopService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuStopService.Click
        GetServiceRef()
        If myService Is Nothing Then
            MsgBox("Error stopping the service, is it installed?")
            Exit Sub
        End If
        If myService.Status = ServiceProcess.ServiceControllerStatus.Running Then
            Try
                myService.Stop()
                Me.DisconnectWhenStopped = True
            Catch ex As Exception
                MsgBox("Error stopping the service: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops the service, polls its refreshed status for up to 60 seconds from the click, then
    ''' starts it again. The two handlers it calls set both timer flags, so the timer disconnects
    ''' and later reconnects.
    ''' </summary>
    Private Sub SubMenuRestartService_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SubMenuRestartService.Click
        Dim t1 As DateTime = Now
        GetServiceRef()
        If myService Is Nothing Then
            MsgBox("Error restarting the service, is it installed?")
            Exit Sub
        End If
        If myService.Status = ServiceProcess.ServiceControllerStatus.Running Then
            Try
                SubMenuStopService_Click(sender, e)
                ' Refresh is needed because the controller's Status stays cached until it is
                ' refreshed.
                While (myService.Status <> ServiceProcess.ServiceControllerStatus.Stopped) And (Now < t1.AddSeconds(60))
                    Application.DoEvents()
                    myService.Refresh()
                End While
                If myService.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                    Call SubMenuStartService_Click(sender, e)
                Else
                    MsgBox("Error restarting the service: Timeout")
                End If
            Catch ex As Exception
                MsgBox("Error restarting the service: " & ex.Message)
            End Try
        End If
    End Sub

End Class
