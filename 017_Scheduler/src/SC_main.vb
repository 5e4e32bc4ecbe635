' Hosts the process's central object. Init starts StartUp on its own thread, which builds every
' subsystem in a fixed order and then stays in a 10 ms housekeeping loop. That loop pumps Windows
' messages, applies DDNS interval changes, watches the Z-Wave threads and runs ShutDownApp once
' gStartShutdown is set. The object is also a remoting endpoint: one GenuineTcp channel publishes
' hsiface to UI clients, and in service mode a second channel publishes this instance to an admin
' client. Log lines, menu changes and config notices go to that admin proxy once Connect has made
' it valid; otherwise they are raised as events for an in-process GUI. A logging thread drains the
' shared log buffer under a lock, two timers drive thermostat polling and dynamic DNS, and most
' coordination runs through shared flags such as gloading, gStartShutdown and gInShutDown.
Imports System.Threading
Imports System.Management
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Services
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports Scheduler.Classes

''' <summary>
''' Derives from MarshalByRefObject, so remote callers get a proxy to this one instance rather than
''' a serialized copy. Because InitializeLifetimeService returns Nothing, the remoting lease never
''' expires however long a client stays idle.
''' </summary>
<Serializable()> Public Class SC_main
    Inherits MarshalByRefObject


#Region " Class variables "


    'now uses Remoting instead of sockets
    Public admin_client As New AdminObjectHolder


    ''' <summary>
    ''' Set by StartClientRemoting: the channel named "remote" on TCP port 8737, through which UI
    ''' clients reach hsiface.
    ''' </summary>
    Private app_channel As Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel
    ''' <summary>
    ''' Set by StartAdminRemoting in service mode: the channel named "remote_admin" on TCP port
    ''' 8739, through which an admin client reaches this instance.
    ''' </summary>
    Private admin_channel As Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel

    ''' <summary>
    ''' Pairs the admin client proxy with a flag. valid stays False until Connect installs a proxy.
    ''' FlushLog, ClearLog, ConfigChanged, RE_ConfigFileChanged and the three RE_ menu methods check
    ''' the flag before using the proxy; when it is False they raise their own events instead.
    ''' </summary>
    Public Class AdminObjectHolder
        Public admin_client As IAdminMessageReceiver
        Public valid As Boolean = False
        Public Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class


    ''' <summary>
    ''' Answer slot for DisplayHSMsgBox. An HSMsgBox handler stores the user's choice here before
    ''' RaiseEvent returns. DisplayHSMsgBox reads the value through gPISC_Ref, which StartUp points
    ''' at this instance.
    ''' </summary>
    Public HSMsgBoxResult As Integer

    ''' <summary>
    ''' Switches to service behaviour. Init opens the admin channel, StartUp pumps messages for 1.5
    ''' s first, FlushLog sends lines to the admin proxy instead of raising LogEntry, and
    ''' StartSentry controls a Windows service rather than launching an exe. Set it before calling
    ''' Init.
    ''' </summary>
    Public RunningAsService As Boolean = False

    Private Const INIT_OK As Short = 0
    Private Const INIT_ERROR_NO_CONFIG_FILE As Short = 1

    ''' <summary>
    ''' Filled by Init from a DNS lookup of "localhost", in upper case; GetServerHost returns it.
    ''' </summary>
    Public gServerHost As String
    ''' <summary>
    ''' Becomes True when ShutDownApp finishes, and also in the endless loop of the installer
    ''' hand-off in StartUp_InstallUpdates. ShutDown clears it only when no shutdown is already
    ''' under way. IsShutdown reports it.
    ''' </summary>
    Public gShutDownComplete As Boolean

    Public gHSHandle As IntPtr

    ''' <summary>
    ''' Used only as the SyncLock target in FlushLog, so the logging thread and the final flush in
    ''' ShutDownApp take the pending text one at a time.
    ''' </summary>
    Private aLockLog() As Object = {"LockLog"}

#End Region
    ''' <summary>
    ''' Every plug-in menu added through RE_HSAddMenu or RE_HSAddMenuEx is kept here, so GetMenus
    ''' can replay them to a GUI that attaches later. RE_HSRemoveMenu deletes entries by plug-in
    ''' name.
    ''' </summary>
    Private pi_menus As New ArrayList


    ''' <summary>
    ''' One recorded plug-in menu. disp_string stays empty when the entry came from RE_HSAddMenu,
    ''' and GetMenus uses that to choose which add event to replay.
    ''' </summary>
    Private Class menu_entry
        Public piname As String
        Public menu_name As String
        Public disp_string As String
        Public Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Used as a one-shot timer: both arming methods set AutoReset to False, so ThermProc re-arms
    ''' it at the end of each run. Being a System.Timers.Timer, its Elapsed event runs on a
    ''' thread-pool thread, not the StartUp thread.
    ''' </summary>
    Private WithEvents ThermTimer As New System.Timers.Timer

    ''' <summary>
    ''' Filled by StartUp_CheckMoney from the hslicensepro.lf registration, together with gPassword
    ''' below.
    ''' </summary>
    Public gLicenseID As String
    Public gPassword As String

    ''' <summary>
    ''' Runs StartUp. Init creates and names it; after start-up it carries the housekeeping loop for
    ''' the life of the process.
    ''' </summary>
    Public StartThread As Thread
    ''' <summary>
    ''' A Windows Forms timer, created by StartDynamicDNS on the StartUp thread. Its Tick arrives
    ''' through that thread's message queue, which the StartUp loop pumps with Application.DoEvents
    ''' about every 10 ms.
    ''' </summary>
    Public WithEvents DYNDNSTimer As Windows.Forms.Timer

    ''' <summary>
    ''' Runs the one-time directory scan in SAD_Proc; started only by StartUp_StartSADThread.
    ''' </summary>
    Private SAD_Thread As Thread


    ''' <summary>
    ''' Returning Nothing gives the marshalled instance an infinite remoting lease. Admin clients
    ''' therefore keep reaching the same object for as long as the process runs.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        'This ensures the object lasts forever
        Return Nothing

    End Function

    ''' <summary>
    ''' Any exception is swallowed, including the one raised when gWebServer has not been created
    ''' yet.
    ''' </summary>
    Public Sub StopWebServer()
        Try
            gWebServer.StopHTTPServer()
        Catch ex As Exception

        End Try

    End Sub


#Region "Log Options"
    Public Property MemLogSize() As Integer
        Get
            Return gLogSize
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    Public Property LogOrderTop() As Boolean
        Get
            Return gLogOrderBottom
        End Get
        Set(ByVal Value As Boolean)
            gLogOrderBottom = Value
        End Set
    End Property
#End Region

    Public ReadOnly Property HSUseIEBrowser() As Boolean
        Get
            Return gUseIEBrowser
        End Get
    End Property

    Public ReadOnly Property HSLaunchWebStartup() As Boolean
        Get
            Return gLaunchWebStartup
        End Get
    End Property


#Region "Events"
    'Event to clear the bravobex log
    Public Event HSClearLog()
    'Event when bravobex configuration has been changed
    Public Event HSConfigChanged()
    'Event to log a message (done via event so that it will appear in the GUI as well...
    Public Event LogEntry(ByVal entry As String)

    ''' <summary>
    ''' HSAddMenu and HSAddMenuEx fire in two cases: from the RE_ methods when no admin client is
    ''' valid, and from GetMenus when it replays pi_menus.
    ''' </summary>
    Public Event HSAddMenu(ByVal piname As String, ByVal menu_name As String)
    Public Event HSAddMenuEx(ByVal piname As String, ByVal menu_name As String, ByVal disp_string As String)
    Public Event HSRemoveMenu(ByVal piname As String)
    Public Event SwitchTab(ByVal tab As Short)
    Public Event ConfigFileChanged()

    Public Event ForceFront(ByVal hwnd As Integer)
    Public Event ShutdownComplete()

    ''' <summary>
    ''' Asks the host to close. It is raised by SignalShutdown, by the StartUp loop when the
    ''' shutdown was not requested through ShutDown, after a start-up failure, and during the
    ''' installer hand-off.
    ''' </summary>
    Public Event StartShutdown()
    ''' <summary>
    ''' Handlers answer by writing TestConnectionResponse, which TestAdminConnection returns once
    ''' the synchronous RaiseEvent comes back.
    ''' </summary>
    Public Event TestConnection()
    Public TestConnectionResponse As String
    Public Event HSMsgBox(ByVal mess As String)
    ''' <summary>
    ''' Raised once the start-up sequence ends, whether it completed or was cut short by an
    ''' exception.
    ''' </summary>
    Public Event StartUpComplete()
#End Region



    ''' <summary>
    ''' The constructor dereferences the global objDisplayForm, so that form must exist before this
    ''' object is created. The form is enabled but kept hidden.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        objDisplayForm.Enabled = True
        objDisplayForm.Visible = False

    End Sub

    'Allows the plugin to get 
    Public Sub SignalShutdown()
        ' Only raises the event. It sets none of the shutdown flags; the host is expected to
        ' react, for example by calling ShutDown.
        RaiseEvent StartShutdown()
    End Sub

    Public Sub ForceFrontFunc(ByVal hwnd As Integer)

    End Sub


    ''' <summary>
    ''' Body of the logging thread started by StartUp_StartLogging. When ThreadLogging is on and the
    ''' thread has no usable name, it first hands itself to AddSystemThread. It then flushes the
    ''' shared buffer every 100 ms. The loop has no exit; ShutDownApp ends it with Thread.Abort and
    ''' then calls FlushLog once more itself.
    ''' </summary>
    Private Sub LogThread()

        'add me to the active system threads
        If ThreadLogging Then
            Try
                Try
                    If Thread.CurrentThread.Name Is Nothing Then
                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
                Try
                    If Thread.CurrentThread.Name.Trim = "" Then
                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
            Catch ex As Exception
            End Try
        End If
        ' An exception in one flush is swallowed, so a single failed write does not stop later
        ' draining.
        Do
            Try

                'give up some time
                Thread.Sleep(100)

                FlushLog()
            Catch ex As Exception

            End Try

        Loop
    End Sub
    ''' <summary>
    ''' Takes the whole pending gLogTempData buffer in one step under aLockLog, writes it with
    ''' WriteLog, then mirrors the same text to the UI. Nothing is written while gStopFileLogging is
    ''' non-zero or before gSettingsRestored is True. During those times the text keeps accumulating
    ''' and is written as one batch by the first flush afterwards.
    ''' </summary>
    Sub FlushLog()
        Dim temp_display As String = ""
        SyncLock aLockLog
            Try
                If (gLogTempData <> "") And (gStopFileLogging = 0) And gSettingsRestored = True Then
                    temp_display = gLogTempData
                    ' The buffer is emptied inside the lock, before the write. Text appended after
                    ' this point goes into a fresh buffer and is picked up by the next flush 100
                    ' ms later.
                    gLogTempData = ""
                    WriteLog(temp_display)

                    'if we are running as a server and the GUI is not connected, signal the log
                    If gLogMemEnabled Or gloading Or gStartShutdown Then
                        ' A service has no in-process GUI, so the text goes to the admin proxy. It
                        ' is silently dropped when no admin client is valid or when the remote
                        ' call fails.
                        If RunningAsService = True Then
                            If admin_client.valid = True Then
                                Try
                                    admin_client.admin_client.LogMessage(temp_display)
                                Catch ex As Exception
                                    ' couldn't remote it, ignore
                                End Try
                            End If
                        Else
                            RaiseEvent LogEntry(temp_display)
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try
        End SyncLock
    End Sub

#Region "External functions and sub's"
    ''' <summary>
    ''' Creates HSDB first if nothing has created it yet, then saves everything to dbfile. The
    ''' Boolean result is turned into a message string; both messages begin with a space.
    ''' </summary>
    Public Function SaveAsConfigDB(ByVal dbfile As String) As String
        Dim sresult As String = ""

        If HSDB Is Nothing Then
            HSDB = New JsonDatabase
        End If

        Dim success As Boolean = AlvoTra.Database_Utils.SaveConfigDBReal(dbfile, True, DBSaveWhat.Everything)
        If (success = True) Then
            sresult = " Database saved successfully."
        Else
            sresult = " There was a problem saving the database.  Please see the BravoBex log."
        End If
        Return sresult
    End Function

    ''' <summary>
    ''' Chooses the loader from the last four characters, compared case-insensitively. A .MDB file
    ''' is loaded directly. A .XML file is loaded and then saved as a database next to it. Any other
    ''' name returns an error string without loading anything.
    ''' </summary>
    Public Function OpenConfig(ByVal ConfigFile As String) As String
        Dim sresult As String = ""
        Dim newname As String = ""
        Dim done As Boolean
        If Right(ConfigFile, 4).ToUpper = ".MDB" Then
            done = LoadConfigDB(ConfigFile)
        ElseIf Right(ConfigFile, 4).ToUpper = ".XML" Then
            newname = Left(ConfigFile, Len(ConfigFile) - 3)
            newname = newname & "mdb"
            If My.Computer.FileSystem.FileExists(newname) Then
                Dim rresult As Integer = MsgBox("The XML configuration file will be saved to a new database file:" & vbCrLf & newname & vbCrLf & "This file currently exists.  OK to overwrite?", MsgBoxStyle.YesNo, "Create new Database?")
                ' 7 is the MsgBox result for No. Answering No returns immediately, so nothing is
                ' loaded and the existing database is kept.
                If rresult = 7 Then
                    Return "Operation Cancelled."
                End If
                ' The existing database is deleted before LoadConfigXML runs. If the load then
                ' fails, no file remains at newname.
                System.IO.File.Delete(newname)
            End If
            done = LoadConfigXML(ConfigFile)
            If done = True Then
                ' From here, done reflects the save as well as the load. A failure in either step
                ' produces the same "see the log" message.
                done = AlvoTra.Database_Utils.SaveConfigDBReal(newname, True, DBSaveWhat.Everything)
            End If
        Else
            'invalid
            sresult = "Invalid filename provided."
            Return sresult
        End If
        If done = True Then
            sresult = "Configuration Loaded Successfully."
        Else
            sresult = "See the BravoBex log for more information."
        End If
        Return sresult
    End Function

    'Called by admin client
    Public Sub ClearLog()
        ' With a valid admin client, the request goes only to that client, and a failed remote
        ' call is ignored. HSClearLog is raised only when no admin client is valid.
        If admin_client.valid = True Then
            Try
                admin_client.admin_client.ClearLog()
            Catch ex As Exception

            End Try
        Else
            RaiseEvent HSClearLog()
        End If
    End Sub


    Public Sub ConfigChanged()
        ' Same routing as ClearLog: the admin proxy when valid, otherwise the HSConfigChanged
        ' event.
        If admin_client.valid = True Then
            Try
                admin_client.admin_client.ConfigChanged()
            Catch ex As Exception

            End Try
        Else
            RaiseEvent HSConfigChanged()
        End If
    End Sub

    ''' <summary>
    ''' TestConnection handlers run synchronously inside RaiseEvent, so whatever a handler writes to
    ''' TestConnectionResponse becomes the return value. The field is cleared first, so with no
    ''' handler the result is empty. After an exception the function returns the empty string
    ''' assigned on the first line.
    ''' </summary>
    Public Function TestAdminConnection() As String
        TestAdminConnection = ""
        Try
            TestConnectionResponse = ""
            RaiseEvent TestConnection()
            Return TestConnectionResponse
        Catch ex As Exception
            WriteMon("Error", "TestAdminConnection error " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the value an HSMsgBox handler left in HSMsgBoxResult, read through gPISC_Ref. After
    ''' an exception nothing is returned explicitly, so the caller gets 0, the Integer default.
    ''' </summary>
    Public Function DisplayHSMsgBox(ByVal mess As String) As Integer
        Try
            RaiseEvent HSMsgBox(mess)
            Return gPISC_Ref.HSMsgBoxResult
        Catch ex As Exception
            WriteMon("Error", "DisplayHSMsgBox error " & ex.Message)
        End Try
    End Function

    Public Function ImportDB(ByVal dbname As String) As Boolean
        ' Loads the given database through LoadConfigDB with True as its second argument and
        ' returns that call's Boolean result.
        ImportDB = LoadConfigDB(dbname, True)
    End Function

#End Region


    'please note that these have been Re_ - re-named in order to eventually make all calls to them via remoting only!
#Region "Remoting Calls"

    ''' <summary>
    ''' Records the menu first so GetMenus can replay it, then notifies the admin client or raises
    ''' HSAddMenu. Nothing checks for duplicates: adding the same names twice stores two entries,
    ''' and both are replayed.
    ''' </summary>
    Public Sub RE_HSAddMenu(ByVal piname As String, ByVal menu_name As String)
        Dim newmen As New menu_entry
        newmen.menu_name = menu_name
        newmen.piname = piname
        pi_menus.Add(newmen)
        If admin_client.valid = True Then
            Try
                admin_client.admin_client.AddPluginMenu(piname, menu_name)
            Catch ex As Exception

            End Try
        Else
            RaiseEvent HSAddMenu(piname, menu_name)
        End If
    End Sub

    ''' <summary>
    ''' Same as RE_HSAddMenu, but also stores disp_string. GetMenus replays entries that have a
    ''' non-empty disp_string through HSAddMenuEx.
    ''' </summary>
    Public Sub RE_HSAddMenuEx(ByVal piname As String, ByVal menu_name As String, ByVal disp_string As String)
        Dim newmen As New menu_entry
        newmen.menu_name = menu_name
        newmen.piname = piname
        newmen.disp_string = disp_string
        pi_menus.Add(newmen)
        If admin_client.valid = True Then
            Try
                admin_client.admin_client.AddPluginMenuEx(piname, menu_name, disp_string)
            Catch ex As Exception

            End Try
        Else
            RaiseEvent HSAddMenuEx(piname, menu_name, disp_string)
        End If
    End Sub

    ''' <summary>
    ''' An ArrayList's enumerator becomes invalid once the list is modified, so after each removal
    ''' Continue Do restarts the scan from the top. Exit Do is reached only after a full pass finds
    ''' no match, so every entry for piname is removed. Example: entries A, B, A with piname A take
    ''' three passes: two removals and one clean pass.
    ''' </summary>
    Public Sub RE_HSRemoveMenu(ByVal piname As String)
        Do
            Try


                For Each m As menu_entry In pi_menus
                    If m.piname = piname Then
                        pi_menus.Remove(m)
                        Continue Do
                    End If
                Next
            Catch ex As Exception

            End Try
            Exit Do
        Loop
        ' The admin client or GUI is told to drop all of this plug-in's menus even when none were
        ' recorded here.
        If admin_client.valid = True Then
            Try
                admin_client.admin_client.RemoveAllPluginMenus(piname)
            Catch ex As Exception

            End Try
        Else
            RaiseEvent HSRemoveMenu(piname)
        End If
    End Sub

    Public Function GetLog() As String
        ' Returns an empty string until gLogSystem has been created.
        If Not gLogSystem Is Nothing Then Return gLogSystem.GetLog(False)
        Return ""
    End Function

    ''' <summary>
    ''' Replays every recorded menu in the order it was added, always as events and never through
    ''' the admin client. An entry with an empty disp_string is replayed as HSAddMenu, any other as
    ''' HSAddMenuEx.
    ''' </summary>
    Public Sub GetMenus()
        For Each m As menu_entry In pi_menus
            If m.disp_string <> "" Then
                RaiseEvent HSAddMenuEx(m.piname, m.menu_name, m.disp_string)
            Else
                RaiseEvent HSAddMenu(m.piname, m.menu_name)
            End If
        Next
    End Sub


    Public Sub RE_SwitchTab(ByVal tab As Short)
        ' On Error Resume Next means a failing SwitchTab handler is ignored and the caller never
        ' sees an error.
        On Error Resume Next
        RaiseEvent SwitchTab(tab)
    End Sub

    Public Sub RE_ConfigFileChanged()
        ' Same routing as ClearLog: the admin proxy when valid, otherwise the ConfigFileChanged
        ' event.
        If admin_client.valid = True Then
            Try
                admin_client.admin_client.ConfigFileChanged()
            Catch ex As Exception

            End Try
        Else
            RaiseEvent ConfigFileChanged()
        End If
    End Sub


    ' Dummy call for backwards compatibility
    Public Sub SC_SelectMenu(ByVal piname As String, ByVal menu_item As String)
        ' Any failure, including objDisplayForm being Nothing, is ignored through On Error Resume
        ' Next.
        On Error Resume Next
        objDisplayForm.SelectMenu(piname, menu_item)
    End Sub

    Public Function Initializing() As Boolean
        Return gloading
    End Function

    Public Function ShuttingDown() As Boolean
        Return gInShutDown
    End Function

#End Region

#Region "Public Routines"

    'expose this method so we can change it

    Public Sub SetPath(ByVal newpath As String)
        ' Converts forward slashes to backslashes, because later code builds paths with literals
        ' such as "\scripts\". Example: C:/app/bin becomes C:\app\bin. gAppPath receives the same
        ' value.
        gExePath = newpath
        gExePath = Replace(gExePath, "/", "\")
        gAppPath = gExePath
    End Sub

    'lets user set exe version so he doesn't have to use assembly version
    Public Sub SetEXEVersion(ByVal version As String)

        ' Replaces the version text used in the start-up banner and the version log line. StartUp
        ' prints these on its own thread, so calling this before Init guarantees the banner shows
        ' the new value.
        EXEVersion = version

    End Sub
    Public Function GetSetting(ByVal sname As String)
        ' Reads a value from the AutoHome/Settings section with an empty default. The function is
        ' declared without a return type, so it returns Object.
        Return GetConfigSetting("AutoHome", "Settings", sname, "")
    End Function

    ' provides the port number the web server is listening on
    Public Function ServerPort() As Integer
        Return gWebSvrPort
    End Function

    Public Function ServerIPBind() As String
        Return gServerAddressBind
    End Function

    Public Function IPHost() As String
        Return gHostIP
    End Function

    'initialize
    Public Function Init() As String
        ' Starts the process and returns at once. It sets the loading and start-up log flags,
        ' names the calling thread, records the host name, opens the admin channel in service
        ' mode, then runs StartUp on a new thread. Callers learn when start-up ends by polling
        ' IsLoading or handling StartUpComplete. The return value is always an empty string,
        ' because MyLocal is never assigned.
        Dim myhost As System.Net.IPHostEntry
        Dim MyLocal As String = ""


        ' gloading stays True until StartUp_SignalComplete, or the installer hand-off, sets it
        ' back to False.
        gloading = True
        ' Start-up: its log lines also go to Logs\Startup.log (the last start's kept as Previous_Startup.log).
        gStartingUp = True
        gStartupLog = True

        ' A thread's Name can be set only once, so Init must be called on a thread that has not
        ' been named yet; otherwise this assignment throws.
        Thread.CurrentThread.Name = "Main"

        ' Example: a machine whose localhost entry resolves to office-pc stores OFFICE-PC.
        myhost = System.Net.Dns.GetHostEntry("localhost")
        gServerHost = myhost.HostName.ToUpper


        ' The admin channel opens before StartUp runs, so an admin client can connect early and
        ' receive the start-up log lines that FlushLog forwards while gloading is True.
        ' StartAdminRemoting also installs the GenuineChannels event handler, which
        ' StartClientRemoting therefore skips in service mode.
        If RunningAsService Then
            StartAdminRemoting()
        End If
        'Run the install/update process in the startup thread so the initialization screen can update the status

        StartThread = New Thread(AddressOf StartUp)

        ' Thread names follow the pattern "(System)_", then a day-month-year timestamp down to
        ' ten-thousandths of a second, then a role suffix. The logging thread uses the same
        ' pattern.
        StartThread.Name = "(System)_" & Format(Date.Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Startup"
        StartThread.Start()

        Return MyLocal
    End Function

    'Return True if Bravobex is still initializing
    Public Function IsLoading() As Boolean
        Return gloading
    End Function


    ''' <summary>
    ''' Thread body for the scan started by StartUp_StartSADThread. Any exception ends the scan
    ''' without a log entry.
    ''' </summary>
    Private Sub SAD_Proc()
        Try
            ' SAD code
            SAD_RD(gExePath)
        Catch ex As Exception

        End Try
    End Sub

    'searches all subs/files under the given path
    Private Sub SAD_RD(ByVal SourceDir As String)
        ' Depth-first walk of SourceDir. Entries named hssdecoder.exe (compared trimmed and
        ' lower-cased) are queued, and every subdirectory is searched before this directory's
        ' queue is processed. Each queued file is set to Normal, which clears read-only, and then
        ' deleted. Errors at any step are swallowed, so an unreadable directory is simply skipped.
        Dim CurrentDir As New System.IO.DirectoryInfo(SourceDir)
        Dim CurrentFileOrDir As System.IO.FileSystemInfo
        Dim q As New Queue
        Dim subdir As System.IO.DirectoryInfo
        Dim sub_list As System.IO.FileSystemInfo()

        Try
            For Each CurrentFileOrDir In CurrentDir.GetFileSystemInfos()

                'we are searching for this file
                If CurrentFileOrDir.Name.ToLower.Trim = "hssdecoder.exe" Then
                    q.Enqueue(CurrentFileOrDir.FullName)
                End If
                Application.DoEvents()
            Next

            ' Recursion comes before this level's deletions, so matching files in subfolders are
            ' removed before those in the parent folder.
            sub_list = CurrentDir.GetDirectories("*")
            For Each subdir In sub_list
                SAD_RD(subdir.FullName)
                Application.DoEvents()
            Next

        Catch ex As Exception
        End Try


        'ok, we processed all files in this directory, now we delete the queued files

        Dim filestr As String = ""
        Try

            ' Each file gets a System.IO delete and then a second attempt through
            ' My.Computer.FileSystem. Both fail silently, so a file that cannot be removed is left
            ' in place.
            If q.Count > 0 Then
                Do
                    filestr = q.Dequeue.ToString
                    Try
                        System.IO.File.SetAttributes(filestr, IO.FileAttributes.Normal)
                    Catch ex As Exception
                    End Try
                    Application.DoEvents()
                    Try
                        System.IO.File.Delete(filestr)
                    Catch ex As Exception
                    End Try
                    Application.DoEvents()
                    Try
                        My.Computer.FileSystem.DeleteFile(filestr)
                    Catch ex As Exception
                    End Try
                Loop While q.Count > 0
            End If

        Catch ex As Exception

        End Try


    End Sub

    'Startup all the classes, start plugins, load config, setup web server, start Speech host (optional), VR host (optional)
    'Startup Auto scripts, start timer process.
    Public Sub StartUp()
        ' Throttle for the Z-Wave warning in the housekeeping loop below. It stays Nothing until
        ' the first warning is shown.
        Dim last_z_wave_warning As Stopwatch = Nothing
        Dim show_z_wave_warning As Boolean = False
        ' Runs on StartThread for the life of the process. The StartUp_ steps run in order inside
        ' one Try, so an exception that escapes any step skips every later step, shows a message
        ' box and requests shutdown. Most steps catch their own errors, so usually only uncaught
        ' ones end the sequence. Afterwards the method never returns: it becomes the housekeeping
        ' loop at the end.
        HE2 = New HSCompWebTable
        ' this process holds the devices: DeviceClass reads and writes its own fields (Local)
        If gInHomeSeer.Count = 0 Then gInHomeSeer.Add("Scheduler")

        Dim Local As String = ""
        Try

            ' The text returned by SetLocalization is kept and logged later by
            ' StartUp_VersionMessage, once logging is running.
            Local = SetLocalization(RunningAsService)

        Catch ex As Exception

        End Try

        ' When started through Init, StartThread already has a non-blank name. In that case
        ' neither branch renames the thread, and it is not passed to AddSystemThread here.
        If ThreadLogging Then
            Try
                Try
                    If Thread.CurrentThread.Name Is Nothing Then
                        Try
                            Thread.CurrentThread.Name = "(System)_" & Format(Date.Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_BravoBex Main"
                        Catch ex As Exception

                        End Try

                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
                Try
                    If Thread.CurrentThread.Name.Trim = "" Then
                        Try
                            Thread.CurrentThread.Name = "(System)_" & Format(Date.Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_BravoBex Main"
                        Catch ex As Exception

                        End Try
                        AddSystemThread(Thread.CurrentThread)
                    End If
                Catch ex As Exception
                    AddSystemThread(Thread.CurrentThread)
                End Try
            Catch ex As Exception

            End Try
        End If

        Try

            ' during startup service  mode, we need to give the interactive
            ' session a chance to start. Otherwise system services that require
            ' the interactive desktop will fail. (such as com ports)
            If RunningAsService = True Then
                ' 15 passes × 100 ms give 1.5 s of message pumping before any subsystem starts.
                For i As Integer = 1 To 15
                    Application.DoEvents()
                    Thread.Sleep(100)
                Next
            End If


            ' Order dependencies in this list: logging starts before the banner; hsiface from
            ' CreateClasses_1 exists before StartUp_ClientRemoting marshals it and before
            ' PowerFailRecovery calls it. gZwave is created in CreateClasses_1, initialised in
            ' ZWave_Init, and only then polled. gSpeech is created in StartUp_SpeakerClass and
            ' initialised later in StartUp_SpeechRemoting.
            BackupManager.ApplyRestore()
            StartUp_OpenSettings()
            StartUp_StartResourceManager()
            StartUp_StartLogging()
            StartUp_VersionMessage(Local)
            ' From here on, gPISC_Ref refers to this instance; DisplayHSMsgBox reads
            ' HSMsgBoxResult through it.
            gPISC_Ref = Me
            ' Not KillPluginProcesses(): it ends HSPI_ processes by name, none of which this run has started yet; the plug-in manager ends the ones it starts.
            StartUp_CreateDirectories()
            CRYPTO_PW = DecodeHex(CRYPTO_PW, en_US)
            StartUp_InitDeviceStatus()
            StartUp_StartSADThread()
            StartUp_CreateClasses_1()
            StartUp_GetSettings()
            SetHostAddress()
            StartUp_CreateClasses_2()
            StartUp_Database()
            StartUp_StartEnergy_Real()
            WriteMon("Startup", "BravoBex version is: " & EXEVersion)
            StartUp_ClientRemoting()
            ASCIIControl.StartIfEnabled()
            StartUp_SpeakerClass()
            StartUp_HSPhone()
            InitScripting()
            ' This call may never return. When the installer exe is present, this thread stays in
            ' StartUp_InstallUpdates and none of the following steps run.
            StartUp_InstallUpdates()
            gProgStartTime = Now
            StartUp_RestoreDeviceState()
            StartUp_ZWave_Init()
            StartUp_Plugins()
            StartUp_WebServer()
            StartUp_TimeCheck()
            StartUp_Automation()
            StartUp_CheckMoney()
            StartUp_SpeechRemoting()
            StartUp_PowerFailRecovery()
            WriteMon("Startup", "Starting Event Scheduler...")
            InitScheduler()
            StartUp_ZWave_Polling()
            StartUp_Misc()
            ' Loading ends before the start script runs. Initializing and IsLoading therefore
            ' report False while startup.vb may still be running.
            StartUp_SignalComplete()
            StartUp_RunStartScript()
            StartUp_StartSentryWatchdog()
            WriteMon("Startup", "Start up complete.")

        Catch ex As Exception
            ' Any exception that escaped a step ends up here: the user sees a message box and the
            ' host is asked to shut down. StartUpComplete is still raised, and the loop below
            ' still runs; ShutDownApp executes there once gStartShutdown is set.
            MsgBox("Unable to load, most likely the application is not installed properly: " & ex.Message & " at line " & Err.Erl)
            RaiseEvent StartShutdown()
        End Try

        RaiseEvent StartUpComplete()

        ' The outer Do restarts the inner loop after any exception, so housekeeping never stops.
        ' Each pass sleeps 10 ms and pumps this thread's message queue, which is what delivers
        ' DYNDNSTimer ticks.
        Do
            Try
                Do
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)

                    ' Interval changes requested elsewhere are applied here, so the Forms timer is
                    ' changed only on the thread that created it.
                    If DYDNSUpdateIntervalChanged = True Then
                        DYDNSUpdateIntervalChanged = False
                        UpdateDYDNSTimerInterval()
                    End If
                    ' ShutDownApp runs on this thread and sets gInShutDown at its start, so it
                    ' runs once. Afterwards the loop keeps spinning but skips the Z-Wave checks.
                    If gStartShutdown AndAlso Not gInShutDown Then
                        ' A shutdown not asked for by the host (ShutDown) is announced to it first.
                        If Not HostAskedShutdown Then RaiseEvent StartShutdown()
                        ShutDownApp()
                    End If
                    If gInShutDown = False Then
                        If gSelectedZwaveInterface <> "None" Then
                            If gZwaveInitialized Then
                                ' While Z-Wave is configured and initialised, the exec and poll
                                ' thread checks run on every pass, roughly every 10 ms.
                                If Not gZwave Is Nothing Then
                                    gZwave.ExecThreadProc_Start_Check()
                                    gZwave.PollThread_Start_Check()
                                Else
                                    ' If the Z-Wave object is missing while an interface is
                                    ' configured and initialised, the first detection creates the
                                    ' stopwatch and warns at once. Later passes warn again only
                                    ' after more than 300 s, restarting the timing each time.
                                    ' Example: detected at t=0, the warning shows; at t=120 s
                                    ' nothing is logged; at t=301 s it shows again.
                                    show_z_wave_warning = False
                                    If Not last_z_wave_warning Is Nothing Then
                                        If last_z_wave_warning.IsRunning Then
                                            If last_z_wave_warning.Elapsed.TotalSeconds > 300 Then
                                                show_z_wave_warning = True
                                                last_z_wave_warning.Stop()
                                                last_z_wave_warning.Reset()
                                                last_z_wave_warning.Start()
                                            End If
                                        Else
                                            last_z_wave_warning.Reset()
                                            last_z_wave_warning.Start()
                                        End If
                                    Else
                                        last_z_wave_warning = New Stopwatch
                                        last_z_wave_warning.Start()
                                        show_z_wave_warning = True
                                    End If
                                    If show_z_wave_warning Then
                                        'Somehow, the Z-Wave Class has been removed, but the system has a z-wave interface configured
                                        'And it's initialized....something is very wrong.
                                        WriteMon("Z-Wave Error", "==========================================================================================")
                                        WriteMon("Z-Wave Error", "==========================================================================================")
                                        WriteMon("Z-Wave Error", "== A critical Z-Wave error has been detected.  A Z-Wave interface is configured in the  ==")
                                        WriteMon("Z-Wave Error", "== system, it was once initialized, but the Z-Wave Class object has been destroyed.     ==")
                                        WriteMon("Z-Wave Error", "==                                                                                      ==")
                                        WriteMon("Z-Wave Error", "== Z-Wave services are likely NOT functioning properly - please restart BravoBex        ==")
                                        WriteMon("Z-Wave Error", "== immediately and report this situation to BravoBex Technologies.  We apologize for    ==")
                                        WriteMon("Z-Wave Error", "== this inconvenience.                                                                  ==")
                                        WriteMon("Z-Wave Error", "==========================================================================================")
                                        WriteMon("Z-Wave Error", "==========================================================================================")
                                    End If


                                End If
                            End If
                        End If
                    End If

                Loop
            Catch ex As Exception
                WriteMon("Error", "In main thread: " & ex.Message)
            End Try
        Loop


    End Sub

    ''' <summary>
    ''' Prints the start-up banner, then .NET version notes and the localization text. " (DEBUG
    ''' Build)" is appended unconditionally.
    ''' </summary>
    Private Sub StartUp_VersionMessage(ByRef Local As String)
        Dim temp As String = ""
        Dim start As Short
        Dim Service As String = ""
        Try
            If RunningAsService = True Then Service = " (Service Mode)"
            temp = "BravoBex version " & EXEVersion & Service & " Starting Now"
            temp = temp & " (DEBUG Build)"
            Try
                ' Centres the banner in 80 columns. Example: a 60-character message gives
                ' CInt((80-60)/2) = 10 spaces; 61 characters give 9.5, which CInt rounds to the
                ' even 10. Any message longer than 78 characters yields 0 or less and is clamped
                ' to 1 below.
                start = CInt((80 - Len(temp)) / 2)
            Catch ex As Exception
                start = 1
            End Try
            If start < 1 Then start = 1
            WriteMon("Startup", " ")
            WriteMon("Startup", "********************************************************************************")
            WriteMon("Startup", Space(start) & temp)
            WriteMon("Startup", "********************************************************************************")
            WriteMon("Startup", " ")
            ' Below major version 2, two errors are logged. Version 2.x with x above 0 logs an
            ' informational line. Exactly 2.0, or any major version of 3 or more, logs nothing.
            If System.Environment.Version.Major < 2 Then
                WriteMon("Error", "Microsoft .NET Framework version 2.0 is required to run this version of BravoBex")
                WriteMon("Error", "Microsoft .NET Framework version " & System.Environment.Version.Major.ToString & "." & System.Environment.Version.Minor.ToString & " is installed")
            Else
                If System.Environment.Version.Major = 2 And System.Environment.Version.Minor > 0 Then
                    WriteMon("Startup", "Microsoft .NET Framework version " & System.Environment.Version.Major.ToString & "." & System.Environment.Version.Minor.ToString & " is installed")
                End If
            End If

            If Not String.IsNullOrEmpty(Local) Then
                WriteMon("Startup", Local)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StartUp_StartResourceManager()
        Try
            ' If this fails, RM keeps its previous value and only a warning line is logged.
            RM = New HSResCode(HSCulture)
        Catch ex As Exception
            WriteMon("Startup", "Error starting Resource Manager - messages may not display properly: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The log is opened before the drain thread starts. The thread runs under HSCulture, so any
    ''' culture-dependent formatting done on it follows the configured culture.
    ''' </summary>
    Private Sub StartUp_StartLogging()
        StartUp_OpenLog()
        gLogThread = New Thread(AddressOf LogThread)
        gLogThread.Name = "(System)_" & Format(Date.Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Logging"
        gLogThread.CurrentCulture = HSCulture
        gLogThread.Start()
    End Sub

    ''' <summary>
    ''' Three separate Try blocks, so a failing HTTP check does not stop the updater, and a failing
    ''' updater does not stop DDNS.
    ''' </summary>
    Private Sub StartUp_Misc()
        Try
            WriteMon("Startup", "Checking HTTP connection...")
            gWebServer.CheckHTTPConnections()
        Catch ex As Exception
            WriteMon("Error", "Exception checking HTTP Connection: " & ex.Message)
        End Try
        Try
            WriteMon("Startup", "Updater services starting...")
            InitUpdater()
        Catch ex As Exception
            WriteMon("Error", "Exception starting updater services: " & ex.Message)
        End Try
        Try
            WriteMon("Startup", "Starting DDNS service...")
            StartDynamicDNS()
        Catch ex As Exception
            WriteMon("Error", "Exception starting DDNS services: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_ZWave_Polling()
        Try
            ' Poll and Z-Health threads start only when the selected interface is not "None" and
            ' Z-Wave is initialised. Thermostat polling starts whenever Z-Wave is initialised,
            ' even if the interface is "None"; its first run comes 3 s later.
            If gSelectedZwaveInterface <> "None" Then
                If gZwaveInitialized Then
                    gZwave.PollThread_Start_Check()
                    gZwave.ZHealth_Start()
                End If
            End If
            If gZwaveInitialized Then
                KickThermPoll()
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception starting Z-Wave Z-Health or Polling Services: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_RunStartScript()
        Try
            ' Runs only when the hslicensepro.lf status is anything other than REG_UNREG. It looks
            ' in scripts for startup.vb, then .vbs, then .txt and runs the first one found. If
            ' none exists, a default Startup.txt is extracted from resources and run. It also
            ' creates a default ShutDown.txt when no ShutDown .txt, .vbs or .vb exists;
            ' ShutDownApp looks for these three names.
            If Not clsRegister.GetRegistrationStatus("hslicensepro.lf") = clsRegister.REGISTRATION_MODES.REG_UNREG Then


                'Run the startup script
                If My.Computer.FileSystem.FileExists(gExePath & "\scripts\startup.vb") Then
                    WriteMon("Startup", "Running the Startup.VB Script")
                    TriggerRunScript("startup.vb", True, 0, "", True, "Startup")

                ElseIf My.Computer.FileSystem.FileExists(gExePath & "\scripts\startup.vbs") Then
                    WriteMon("Startup", "Running the Startup.VBS Script")
                    TriggerRunScript("startup.vbs", True, 0, "", True, "Startup")

                ElseIf My.Computer.FileSystem.FileExists(gExePath & "\scripts\startup.txt") Then
                    WriteMon("Startup", "Running the Startup.txt Script")
                    TriggerRunScript("startup.txt", True, 0, "", True, "Startup")
                Else
                    ' For the rare instance where both the registry is corrupted and the user deleted the default
                    ' startup script, ensure that another default script is in place.
                    Try
                        ' A failed extraction is ignored; the existence check below decides
                        ' whether a script runs or a warning is logged.
                        GetResourceToFile("Startup.txt", gExePath + "\scripts\Startup.txt")
                    Catch
                    End Try
                    If My.Computer.FileSystem.FileExists(gExePath & "\scripts\startup.txt") Then
                        WriteMon("Startup", "Running the Startup.txt Script")
                        TriggerRunScript("startup.txt", True, 0, "", True, "Startup")
                    Else
                        WriteMon("Warning", "No Startup script was found in the scripts directory - cannot run startup script.")
                    End If
                End If
                'Create the shutdown script
                If My.Computer.FileSystem.FileExists(gExePath & "\scripts\ShutDown.txt") Or My.Computer.FileSystem.FileExists(gExePath & "\scripts\ShutDown.vbs") Or My.Computer.FileSystem.FileExists(gExePath & "\scripts\ShutDown.vb") Then
                Else
                    'Create a default shutdown file
                    Try
                        WriteMon("Startup", "Shutdown script not detected - creating default ShutDown.txt script...")

                        GetResourceToFile("ShutDown.txt", gExePath + "\scripts\ShutDown.txt")
                    Catch ex As Exception

                    End Try
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception trying to execute Startup script: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The exec thread and the event-checking threads start in separate Try blocks, so either can
    ''' fail without stopping the other.
    ''' </summary>
    Private Sub StartUp_Automation()
        ' Start automation engine
        WriteMon("Startup", "Start automation engine...")

        ' start the Exec thread
        Try
            ExecCommand.InitExecThread()
        Catch ex As Exception
            WriteMon("Error", "Exception starting the Executive Thread: " & ex.Message)
        End Try

        Try
            ' Start trigger (event) checking thread
            StartEventThreads()
        Catch ex As Exception
            WriteMon("Error", "Exception starting the Event Monitor Thread: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_SignalComplete()
        ' Both loading flags are cleared before the wait handle is set, so any thread woken by
        ' gWaitAppStartingComplete already sees start-up as finished.
        gloading = False
        gStartingUp = False
        'Signal shutdown is ok to initiate....
        gWaitAppStartingComplete.Set()
    End Sub

    Private Sub StartUp_ClientRemoting()
        ' Initialize the remoting engine to allow incoming connections from remote clients
        ' This will raise events that we collect in the "GenuineChannelsEventHandler" below
        WriteMon("Startup", "Starting remoting (Remote client connection monitor)")
        ' hsiface is marshalled inside StartClientRemoting, so it must already exist, which
        ' CreateClasses_1 ensures.
        StartClientRemoting()
    End Sub

    Private Sub StartUp_SpeakerClass()
        Try
            WriteMon("Startup", "Creating Speaker Client Interface Object...")
            ' Replaces the gSpeech object that CreateClasses_1 created. StartUp_SpeechRemoting
            ' later initialises this instance.
            gSpeech = New clsSpeech
        Catch ex As Exception
            WriteMon("Error", "Initializing speech interface class: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_SpeechRemoting()
        Try
            ' Initialize the speech remoting interface that was set up in Startup_SpeakerClass
            WriteMon("Startup", "Initializing Speaker Client Interface")
            gSpeech.InitSpeechSystem()
        Catch ex As Exception
            WriteMon("Error", "Initializing speech remoting interface: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_TimeCheck()
        ' Reruns SetSecOffset for the time triggers of every event flagged SECURITY when the day
        ' changed since last_event_time, or when noon was crossed. If the setting is missing or
        ' unreadable, the current time is used instead. Afterwards it starts the plug-in check
        ' timer and deletes GRM files.
        Dim curevent As Classes.EventClass = Nothing

        Dim last_check As Date
        Dim last_event_time As String = Now.ToString
        Try
            ' If CDate cannot parse the stored value, the exception is swallowed and
            ' last_event_time keeps the current time set above.
            last_event_time = CDate(GetConfigSetting("AutoHome", "Settings", "last_event_time", Now)).ToString
        Catch ex As Exception
        End Try

        ''check the last_event_time, if the day does not match or if the time is more than 12 hours
        'ago, recalculate the sun events

        Try
            If Not IsDate(last_event_time) Then
                last_check = Now
            Else
                last_check = CDate(last_event_time)
            End If
        Catch ex As Exception
            WriteMon("Error", "Startup (last time check) error-1, " & ex.Message & ", " & ex.Source)
        End Try

        Try

            ' Examples: last check yesterday at 23:00 → a new day, so offsets are recalculated.
            ' Last check today at 09:00 with the time now 13:00 → noon was crossed, so they are
            ' recalculated. Last check today at 13:00 with the time now 15:00 → skipped.
            If (Today <> last_check.Date) Or (TimeOfDay >= #12:00:00 PM# And last_check.TimeOfDay < TimeSpan.FromHours(12)) Then

                Dim ev As clsEventEnumeration

                ev = EV_Request(EventList_Request.Get_Enumerator)

                Do While Not ev.Finished
                    curevent = ev.GetNext
                    If Not curevent Is Nothing Then
                        If curevent.MiscCheck(evMISC.SECURITY) Then
                            For Each trig As EvTrig_BASE In curevent.Triggers.GetAll
                                If TypeOf trig Is EvTrig_TIME Then SetSecOffset(DirectCast(trig, EvTrig_TIME))
                            Next
                        End If
                    End If
                Loop
            End If
        Catch ex As Exception
            WriteMon("Error", "Startup (last time check) error-2, " & ex.Message & ", " & ex.Source)
        End Try


        'start the plugin check timer...checks to see if plugins are still running
        If gPluginDebugNoRestart <> 1 Then
            gHSPI.StartCheckTimer()
        End If

        Try
            DeleteGRMFiles()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds the location and group lists before the web server starts, then starts the server and
    ''' the mail client.
    ''' </summary>
    Private Sub StartUp_WebServer()
        ' Start all the start up options web server stuff
        SetLocationsList()
        SetGroupsList()
        ASPHost.csutils.SetAllowUnsafeHeaderParsing20()

        Try
            'start the web server
            RunStatus = Web_Server.run_status_values.RUN_STATUS_NOT_STARTED
            gWebServer.StartHTTPServer()
            Do
                Threading.Thread.Sleep(10)
            Loop While RunStatus = Web_Server.run_status_values.RUN_STATUS_NOT_STARTED

        Catch ex As Exception
            WriteMon("Error", "Exception starting the web server: " & ex.Message)
        End Try

        'Loading email popper stuff (used in the event processing....)	

        Try
            ' The mail client starts when POP checking is non-zero or Outlook use is 1. Str adds a
            ' leading space to each number in the log line.
            If gPOPCheckForMail <> 0 Or gUseOutlook = 1 Then
                WriteMon("Startup", "Initializing email " & Str(gPOPCheckForMail) & " " & Str(gUseOutlook))
                gPOPMail.InitPOPClient()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub StartUp_ZWave_Init()
        ' Z-Wave stuff
        Dim result As String = ""
        Try
            ' Any text returned by Init is logged as an error. If Init throws, result stays empty
            ' and only the exception message is logged.
            result = gZwave.Init(False)
        Catch ex As Exception
            WriteMon("Error", "Loading Z-Wave components: " & ex.Message)
        End Try
        If Not String.IsNullOrEmpty(result) Then WriteMon("Error", result)
    End Sub

    Private Sub StartUp_Plugins()
        ' Start pluggin checks
        Try

            gHSPI.InitHSCompatibility()
            ' Plug-in discovery is skipped while plug-in debug mode is on; only a warning is
            ' logged.
            If gPluginDebug = 0 Then
                WriteMon("Startup", "Checking for available plug-ins")
                gHSPI.FindInterfaces()
            Else
                WriteMon("Warning", "Plug-in Debug is enabled")
            End If

            'init plugins
            Try
                WriteMon("Startup", "Initializing Plug-Ins")
                gHSPI.InitIOPlugins()
                gHSPI.InitX10Interface()
                gHSPI.InitIRInterface()
                gHSPI.InitIOPlugins()
            Catch ex As Exception
                WriteMon("Error", "Initializing plugins: " & ex.Message)
            End Try

            'phone
            If Not gPhoneApp Is Nothing AndAlso gPhoneApp.NumLines > 0 Then
                InitPhoneWeb()
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception starting Plug-Ins on line " & Err.Erl.ToString & " = " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The DownloadPending.txt marker is always deleted; a missing file or failure is ignored. If
    ''' selbelias.exe exists after InstallPendingUpdates, it is launched with the updates2\install
    ''' path as its third LaunchApp argument. Start-up is then marked finished, the host is asked to
    ''' shut down, and this thread loops forever setting gShutDownComplete, so no later StartUp step
    ''' runs.
    ''' </summary>
    Private Sub StartUp_InstallUpdates()
        ' Installs any pending updates
        WriteMon("Startup", "Checking for pending updates to be installed...")

        Try   'Delete the Downloadpending.txt file from updates2 directory
            IO.File.Delete(gExePath & "\updates2\DownloadPending.txt")
        Catch
        End Try

        InstallPendingUpdates()

        If My.Computer.FileSystem.FileExists(gExePath & "\selbelias.exe") Then
            LaunchApp(gExePath & "\selbelias.exe", "", gExePath & "\updates2\install", ProcessPriorityClass.Normal)
            gloading = False
            'Signal shutdown is ok to initiate....
            gWaitAppStartingComplete.Set()
            RaiseEvent StartShutdown()
            Do
                gShutDownComplete = True
                Thread.Sleep(100)
            Loop

        End If
    End Sub

    Private Sub StartUp_HSPhone()
        ' The shared PhoneApp fields are set before Init. gPhoneApp.Init always runs, but InitHSP
        ' runs only for REGISTERED or TRIAL status. Any exception skips the remaining steps and is
        ' logged.
        Try
            gPhoneApp = New PhoneApp
            PhoneApp.gExePath = gExePath
            PhoneApp.hs = hsiface
            ghsp = New hsp
            ghsp.gPhoneApp = gPhoneApp
            gPhoneApp.PreInit()
            clsRegister.InitLF("hsphone.lf")
            Dim t_status As clsRegister.REGISTRATION_MODES
            t_status = clsRegister.GetRegistrationStatus("hsphone.lf")
            If t_status = clsRegister.REGISTRATION_MODES.REG_REGISTERED Or t_status = clsRegister.REGISTRATION_MODES.REG_TRIAL Then
                Phone_Licensed = True
            Else
                Phone_Licensed = False
            End If
            If Phone_Licensed = True Then
                WriteMon("Startup", "Initializing phone interface...")
            End If
            gPhoneApp.Init()
            If Phone_Licensed = True Then
                InitHSP()
            End If
        Catch ex As Exception
            WriteMon("Error", "Initializing phone interface: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_Database()
        Try
            ' The item-save thread starts before the configuration loads. ShutDownApp stops it
            ' before its own final full save.
            AlvoTra.Database_Utils.SaveItemThreadInit()
            WriteMon("Startup", "Database SAVE process started.")
            WriteMon("Startup", "Loading configuration file ...")
            AlvoTra.Database_Utils.LoadConfig(gConfigFilename)
        Catch ex As Exception
            WriteMon("Error", "Exception starting database services, " & Err.Erl.ToString & " = " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_GetSettings()
        ' Get settings
        WriteMon("Startup", "Loading Settings")
        ' If RestoreSettings fails, the error is logged but "Settings Loaded." is still written
        ' and sunrise/sunset is still calculated. An exception from GetSunRiseSunSet is not caught
        ' here.
        Try
            RestoreSettings()
        Catch ex As Exception
            WriteMon("Error", "Loading settings: " & ex.Message)
        End Try

        WriteMon("Startup", "Settings Loaded.")

        GetSunRiseSunSet()
        WriteMon("Startup", "Current sunrise/sunset values calculated.")
    End Sub

    Private Sub StartUp_CreateClasses_1()
        ' create the class objects
        WriteMon("Startup", "Creating Class Objects...")
        ' All objects are created in one Try. If a constructor throws, every object after it in
        ' this list is left uncreated, and the error is logged with Err.Erl.
        Try
            gclsComPorts = New clsComPorts
            WriteMon("Startup", "COM port classes started.")

            hsiface = New hsapplication()
            hsiface.InitGC()


            WriteMon("Startup", "Application interface class started.")

            gWebServer = New Web_Server
            WriteMon("Startup", "Web server class started.")

            gSendEmail = New SendMail
            WriteMon("Startup", "E-Mail SEND class started.")

            gPOPMail = New clsPOPMail
            WriteMon("Startup", "E-Mail RECEIVE class started.")

            gZwave = New clsZwave
            WriteMon("Startup", "Z-Wave class started.")


            gHSPI = New clsHSPI
            WriteMon("Startup", "Plug-In Interface class started.")

            gSpeech = New clsSpeech
            WriteMon("Startup", "Speech recognition class started.")

            gDialer = New clsDialer
            WriteMon("Startup", "HSPhone dialer class started.")

            gcpuxa = New cpuxa

        Catch ex As Exception
            WriteMon("Error", "Exception creating classes (1-" & Err.Erl.ToString & ") - BravoBex may NOT run properly! :" & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_CreateClasses_2()
        Try
            '******* Some classes must be created in the current thread due to the Windows event processing
            gsystem = New phone0
            WriteMon("Startup", "HSPhone external interface class started.")

            gLegacyVR = New clsVR("Local")
            WriteMon("Startup", "Local voice recognition class started.")
        Catch ex As Exception
            WriteMon("Error", "Exception creating classes (2-" & Err.Erl.ToString & ") - BravoBex may NOT run properly! :" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the status, value, last change and device object of every cell in both x10codes and
    ''' x10codes_temp. Both loops take their bounds from x10codes and apply them to both arrays.
    ''' </summary>
    Private Sub StartUp_InitDeviceStatus()
        ' Set ALL X10 devices to unknown on startup
        Dim house As Integer
        Dim device As Integer

        For house = 0 To UBound(x10codes)
            For device = 0 To UBound(x10codes, 2)
                x10codes(house, device).Status = XTIF_STATUS.UNKNOWN
                x10codes(house, device).Value = 0
                x10codes(house, device).Last_Change = Nothing
                x10codes(house, device).DevObj = Nothing

                x10codes_temp(house, device).Status = XTIF_STATUS.UNKNOWN
                x10codes_temp(house, device).Value = 0
                x10codes_temp(house, device).Last_Change = Nothing
                x10codes_temp(house, device).DevObj = Nothing


            Next device
        Next house
    End Sub

    Private Sub StartUp_StartSADThread()
        ' SAD code
        Try
            ' Runs the scan at most once per configuration. SADProc is saved as True before the
            ' thread starts, so later starts skip it even if this scan fails. A stored value that
            ' CBool cannot parse throws, is caught, and no scan runs.
            If CBool(GetConfigSetting("AutoHome", "Settings", "SADProc", "False").Trim) = False Then
                SaveConfigSetting("AutoHome", "Settings", "SADProc", "True")
                Try
                    SAD_Thread = New Thread(AddressOf SAD_Proc)
                    SAD_Thread.Name = "HS SAD Proc"
                    SAD_Thread.CurrentCulture = HSCulture
                    SAD_Thread.Priority = ThreadPriority.BelowNormal
                    SAD_Thread.Start()
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StartUp_CreateDirectories()
        ' create directories

        Try


            ' save the application path for use in the HTML (used by HTTP 
            ' module - do not DELETE unless you know what your doing (you don't!) 
            SaveConfigSetting("AutoHome", "Settings", "app_path", gExePath)

            If System.IO.Directory.Exists(gExePath & "\updates2") = False Then
                System.IO.Directory.CreateDirectory(gExePath & "\updates2")
            End If

            If System.IO.Directory.Exists(gExePath & "\updates2\zips") = False Then
                System.IO.Directory.CreateDirectory(gExePath & "\updates2\zips")
            End If

            If System.IO.Directory.Exists(gExePath & "\html\wave") = False Then
                System.IO.Directory.CreateDirectory(gExePath & "\html\wave")
            End If
            If System.IO.Directory.Exists(gExePath & "\wave") = False Then
                System.IO.Directory.CreateDirectory(gExePath & "\wave")
            End If


            If System.IO.Directory.Exists(gExePath & "\html\bin") = False Then
                System.IO.Directory.CreateDirectory(gExePath & "\html\bin")
            End If

            ' The third argument True overwrites the copies in html\bin on every start. The two
            ' optional DLLs are copied only when present.
            System.IO.File.Copy(gExePath & "\Scheduler.dll", gExePath & "\html\bin\Scheduler.dll", True)
            If System.IO.File.Exists(gExePath & "\HS2util.dll") Then System.IO.File.Copy(gExePath & "\HS2util.dll", gExePath & "\html\bin\HS2util.dll", True)
            If System.IO.File.Exists(gExePath & "\interop.dll") Then System.IO.File.Copy(gExePath & "\interop.dll", gExePath & "\html\bin\interop.dll", True)


            If System.IO.Directory.Exists(gExePath & "\config") = False Then
                System.IO.Directory.CreateDirectory(gExePath & "\Config")
            End If
            If System.IO.Directory.Exists(gExePath & "\temp") = False Then
                System.IO.Directory.CreateDirectory(gExePath & "\temp")
            Else
                ' When the temp folder already exists, leftover url_temp* files are deleted. Dir
                ' returns an empty string when nothing matches, and then Kill is skipped.
                If Dir(gExePath & "\temp\url_temp*") <> "" Then
                    Kill(gExePath & "\temp\url_temp*")
                End If
            End If

        Catch ex As Exception
            WriteMon("Error", "Initializing required directories and files: " & ex.Message)
        End Try

        Try
            Dim tmp As String = ""
            'Copy the default style sheet to the html directory
            If Not My.Computer.FileSystem.FileExists(gExePath & "\html\Custom.CSS") Then
                tmp = GetResourceToFile("Custom.CSS", gExePath & "\html\Custom.CSS")

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub StartUp_CheckMoney()
        Try
            ' With more than 7 trial days left, the status is logged at Startup level; with 7 or
            ' fewer, as a Warning. A status outside the three known values is logged as an error.
            Select Case clsRegister.GetRegistrationStatus("hslicensepro.lf", True)
                Case clsRegister.REGISTRATION_MODES.REG_UNREG
                    WriteMon("Warning", "This version of BravoBex is not registered and is currently disabled")
                Case clsRegister.REGISTRATION_MODES.REG_TRIAL
                    If clsRegister.DaysLeftOnTrial("hslicensepro.lf") > 7 Then
                        WriteMon("Startup", "This version of BravoBex is not registered and is running as a trial, " & clsRegister.DaysLeftOnTrial("hslicensepro.lf") & " days remaining.")
                    Else
                        WriteMon("Warning", "This version of BravoBex is not registered and is running as a trial, " & clsRegister.DaysLeftOnTrial("hslicensepro.lf") & " days remaining.")
                    End If
                Case clsRegister.REGISTRATION_MODES.REG_REGISTERED
                    WriteMon("Startup", "This version of BravoBex is registered.")
                Case Else
                    WriteMon("Error", "This version of BravoBex is not registered and is currently disabled")
            End Select
        Catch ex As Exception

        End Try
        ' These reads sit outside the Try. An exception here escapes to StartUp's outer handler
        ' and stops every later start-up step.
        gLicenseID = clsRegister.GetLicenseID("hslicensepro.lf").ToString
        gPassword = clsRegister.GetRegPassword("hslicensepro.lf")

    End Sub

    Private Sub StartUp_PowerFailRecovery()
        ' Check for power failure recovery
        ' ***************************************************************************************************
        Dim last_time As Date
        Dim recovery_done As Boolean
        Try
            ' Reads the power-fail recovery settings, capping the delay at 600 s.
            EnablePowerfail = GetConfigSetting("AutoHome", "Settings", "EnablePowerfail", 0)
            PowerfailHours = GetConfigSetting("AutoHome", "Settings", "PowerfailHours", 12)
            PowerfailNoScripts = GetConfigSetting("AutoHome", "Settings", "PowerfailNoScripts", 1)
            PowerfailDelay = Val(GetConfigSetting("AutoHome", "Settings", "PowerfailDelay", "30").Trim)
            ' Example: a saved delay of 900 s is cut to 600 s, and 600 is saved back.
            If PowerfailDelay > 600 Then
                PowerfailDelay = 600
                WriteMon("Warning", "Maximum time for power failure recovery delay is 10 minutes.  The setting has been changed.")
                SaveConfigSetting("AutoHome", "Settings", "PowerfailDelay", PowerfailDelay.ToString)
            End If

            ' Defaults to the current time, so a missing setting can never satisfy the 5-minute
            ' rule below.
            last_time = GetConfigSetting("AutoHome", "Settings", "last_event_time", Now)
        Catch ex As Exception
            WriteMon("Error", "Exception (1) checking powerfailure recovery data: " & ex.Message)
        End Try
        Try
            ' Recovery runs in one of two cases. First: not a first run, not an upgrade, and
            ' gLastShutdownOK is False. Second: otherwise, when more than 5 minutes have passed
            ' since last_event_time. Example: a clean shutdown 10 minutes ago still recovers
            ' through the second rule; one 3 minutes ago does not.
            If EnablePowerfail Then
                recovery_done = False
                If gFirstTimeRun = False Then
                    If gBravoBexUpgrade = False Then
                        If gLastShutdownOK = False Then
                            If PowerfailDelay > 0 Then
                                WriteMon("Startup", "Powerfail Recovery will take place in " & PowerfailDelay.ToString & " seconds.")
                                ' Sleeps on the StartUp thread, so InitScheduler and every later
                                ' start-up step wait for the full delay.
                                Thread.Sleep(PowerfailDelay * 1000)
                            End If

                            recovery_done = True
                            hsiface.PowerFailRecover()
                        End If
                    End If
                End If
                If recovery_done = False Then
                    If DateDiff(DateInterval.Minute, last_time, Now) > 5 Then
                        If PowerfailDelay > 0 Then
                            WriteMon("Startup", "Powerfail Recovery will take place in " & PowerfailDelay.ToString & " seconds.")
                            Thread.Sleep(PowerfailDelay * 1000)
                        End If
                        hsiface.PowerFailRecover()
                    End If
                End If
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception (2) checking powerfailure recovery data: " & ex.Message)
        End Try
    End Sub

    Private Sub StartUp_StartSentryWatchdog()
        Try
            StartSentry()
        Catch ex As Exception
            WriteMon("Warning", "The HS2 Sentry could not be started: " & ex.Message)
        End Try
    End Sub

    Private Sub StartSentry()
        'Start the Sentry watchdog process
        If gSWWatchdogEnabled = False Then
            WriteMon("Startup", "HS2Sentry is disabled in Setup, sentry will not be started.")
        Else
            If RunningAsService Then
                Dim s As ServiceController() = ServiceController.GetServices
                For Each it As ServiceController In s
                    If it.ServiceName.ToLower = "bravobex 2 sentry" Then
                        If it.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                            WriteMon("Startup", "Starting the HS2 Sentry Service")
                            it.Start()

                        Else
                            WriteMon("Startup", "HS2 Sentry Service is already running, not starting")
                        End If
                        Exit For
                    End If
                Next

            Else
                If System.IO.File.Exists(gExePath & "\HS2Sentry.exe") Then
                    If Not IsEXERunning("HS2Sentry") Then
                        WriteMon("Startup", "Starting the HS2 Sentry EXE")
                        LaunchApp(gExePath & "\HS2Sentry.exe", "", gExePath, ProcessPriorityClass.Normal)
                    End If
                End If
            End If
        End If
    End Sub

    'Dynamic DNS Services
    Public Sub StartDynamicDNS()
        ' Runs one update at once, before the timer is armed. The timer is created here on the
        ' StartUp thread, whose message pumping delivers its ticks.
        DYNDNSTimer = New Windows.Forms.Timer
        DYNDNSProc()
        UpdateDYDNSTimerInterval()
        DYNDNSTimer.Enabled = True

    End Sub

    Public Sub UpdateDYDNSTimerInterval()
        Try
            DYNDNSTimer.Stop()

            ' Timer.Interval is an Integer number of milliseconds. 35791 × 60000 = 2,147,460,000,
            ' just under Int32.MaxValue, so larger magnitudes are capped at 35791 minutes. Values
            ' from 0 up to but not including 10, and values of -10 or less, become 10. Math.Abs
            ' then drops the sign. Examples: 5 → 10 minutes; -40000 → 35791; 60 → 3,600,000 ms.
            If Math.Abs(DYNDNSUpdateInterval) > 35791.39411666667 Then
                DYNDNSUpdateInterval = 35791
            ElseIf DYNDNSUpdateInterval < 10 AndAlso (DYNDNSUpdateInterval <= -10 Or DYNDNSUpdateInterval >= 0) Then
                DYNDNSUpdateInterval = 10
            End If

            DYNDNSTimer.Interval = Math.Abs(DYNDNSUpdateInterval) * 60000
            DYNDNSTimer.Start()
        Catch ex As Exception
            WriteMon("Error", "Dynamic Name Service Updater Error: Unable to implement update interval (" & ex.Message & ")")
        End Try
    End Sub

    Private Sub DYNDNSTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DYNDNSTimer.Tick
        Try
            ' The timer is stopped during the update and restarted afterwards, so the next
            ' interval is counted from the end of the update.
            DYNDNSTimer.Stop()
            DYNDNSProc()
            DYNDNSTimer.Start()
        Catch ex As Exception
            WriteMon("Error", "Dynamic Name Service Error: Unable to restart interval timer(" & ex.Message & ")")
        End Try

    End Sub

    ''' <summary>
    ''' Sends a dynamic DNS update when the public IP address changed or the last update is more
    ''' than 28 days old. It reads the account settings, checks the host name suffix, gets the
    ''' public IP address, calls the update URL and sorts the reply into success, retryable failure,
    ''' or configuration error. A configuration error sets DYDNSConfigError, which blocks all
    ''' further updates.
    ''' </summary>
    Public Sub DYNDNSProc()
        Dim WANIP As String = ""
        Dim DYNDNSResult As String = ""

        Dim DYNDNSuser As String = ""
        Dim DYNDNSPasswd As String = ""
        Dim hname As String = ""
        Dim DYNDNSDomain As String = ""


        Try
            DYNDNSuser = GetConfigSetting("AutoHome", "Settings", "wsDomainAccountUser", "").Trim
            ' The stored password is tried three ways: hex-decoded then decrypted, decrypted as
            ' stored, and finally the raw stored text. The first non-empty result is used.
            DYNDNSPasswd = CryptoAPI.DecryptData(DecodeHex(GetConfigSetting("AutoHome", "Settings", "wsDomainAccountPass", ""), Nothing), DYNDNSuser & "seed" & DYNDNSuser, "", "").Trim
            If DYNDNSPasswd = "" Then
                DYNDNSPasswd = CryptoAPI.DecryptData(GetConfigSetting("AutoHome", "Settings", "wsDomainAccountPass", ""), DYNDNSuser & "seed" & DYNDNSuser, "", "").Trim
            End If
            If DYNDNSPasswd = "" Then
                DYNDNSPasswd = GetConfigSetting("AutoHome", "Settings", "wsDomainAccountPass", "").Trim
            End If
            hname = GetConfigSetting("AutoHome", "Settings", "wsDomainName", "").Trim
            DYNDNSDomain = GetConfigSetting("AutoHome", "Settings", "wsDomainEmailTo", "").Trim

            ' Missing host name, user or password ends the update quietly, with no log line.
            If (hname = "") Or (DYNDNSuser = "") Or (DYNDNSPasswd = "") Then
                Exit Sub
            End If

            ' Only host names ending in one of the two accepted suffixes are updated; any other
            ' name logs an error and stops.
            If Not hname.ToLower.EndsWith(".ddns-one.example") AndAlso Not hname.ToLower.EndsWith(".ddns-two.example") Then
                WriteMon("Error", "Dynamic name service is misconfigured with an invalid domain name. Please adjust in Setup")
                WriteMon("Warning", "To disable the update, remove your License ID from the Dynamic DNS setup.")
                Exit Sub
            End If

        Catch ex As Exception
            WriteMon("Error", "During Dynamic Name Service Update: " & ex.Message)
        End Try

        Try
            WANIP = GetMyWANIP()
        Catch ex As Exception
        End Try

        ' An empty WANIP, whether GetMyWANIP returned nothing or threw, only logs warnings;
        ' LastWANIP and DYNDNSLastUpdate stay unchanged.
        If WANIP = "" Then
            WriteMon("Warning", "Dynamic DNS update could not obtain your current external IP address, are you connected to the Internet? ")
            WriteMon("Warning", "To disable the update, remove your License ID from the Dynamic DNS setup.")
        Else
            Try
                ' Examples: a new IP address triggers an update. The same IP with the last update
                ' 30 days ago triggers a refresh. Once DYDNSConfigError is True, nothing is sent
                ' until something clears it.
                If ((WANIP <> LastWANIP) Or (DYNDNSLastUpdate.AddDays(28).CompareTo(Now) < 0)) And DYDNSConfigError = False Then

                    If DYNDNSuser.ToUpper.StartsWith("DYNDNS:") Then
                        DYNDNSuser = "http://" & Mid(DYNDNSuser, 8)
                    Else
                        DYNDNSuser = "http://MYDDNS" & DYNDNSuser
                    End If

                    ' Credentials are embedded as user:password@ in front of the server taken from
                    ' the gDDNSServer setting. Hostname and IP go in the query string, and the
                    ' request uses port 80.
                    DYNDNSResult = hsiface.GetURL(DYNDNSuser & ":" & DYNDNSPasswd & "@" & GetConfigSetting("AutoHome", "Settings", "gDDNSServer", DYNDNS_SERVER).Trim, "/nic/update?hostname=" & hname & "&myip=" & WANIP, True, 80, False)

                    ' A change notice is emailed only when an SMTP recipient is set and the reply
                    ' contains neither "nochg" nor "badauth". It is also sent for a failed update
                    ' reply.
                    If (gSMTPTo <> "") And (Not DYNDNSResult.ToLower.Contains("nochg")) And (Not DYNDNSResult.ToLower.Contains("badauth")) Then
                        If gSMTPFrom <> "" Then
                            gSendEmail.aq(DYNDNSDomain, gSMTPFrom, "The IP address of " & hname & " changed from " & LastWANIP & " to " & WANIP & ".", "The IP address of " & hname & " changed from " & LastWANIP & " to " & WANIP & ".", "", "", Nothing)
                        Else
                            WriteMon("Error", "Dynamic DNS updater unable to send email.  The default ""FROM"" address is blank.")
                        End If

                    End If

                    ' "good" means the address was changed and "nochg" means it was confirmed.
                    ' Both refresh DYNDNSLastUpdate, which is saved in en_US format, and
                    ' LastWANIP.
                    If DYNDNSResult.ToLower.Contains("good") Or DYNDNSResult.ToLower.Contains("nochg") Then
                        If DYNDNSResult.ToLower.Contains("good") Then
                            WriteMon("Network", "Dynamic DNS update was successful. Your IP address has changed to: " & WANIP)
                        Else
                            WriteMon("Network", "Dynamic DNS refresh was successful. Your IP address has not changed: " & WANIP)
                        End If
                        DYNDNSLastUpdate = Now

                        SaveConfigSetting("AutoHome", "Settings", "DYNDNSLastUpdate", DYNDNSLastUpdate.ToString(en_US))

                        LastWANIP = WANIP

                    ElseIf DYNDNSResult.StartsWith("ERROR") Or DYNDNSResult = "" Or DYNDNSResult.ToLower.Contains("badauth") Then

                        ' Only an authorization failure suspends updates. An empty or "ERROR"
                        ' reply without one counts as a connection problem and is retried on the
                        ' next tick.
                        If ((DYNDNSResult.ToLower.Contains("unauthorized")) Or (DYNDNSResult.ToLower.Contains("badauth"))) Then
                            'throw warning and SUSPEND this thread until the configuration is updated correctly.
                            WriteMon("Warning", "Dynamic DNS update failed.  Invalid License ID or password.  The password is CASE SENSITIVE.")
                            WriteMon("Warning", "The update process has been suspended until the configuration in setup is updated with the correct information.")
                            DYDNSConfigError = True
                        Else
                            WriteMon("Warning", "Dynamic DNS update could not connect to the server, are you connected to the Internet? ")
                        End If
                        WriteMon("Warning", "To disable the update, remove your License ID from the Dynamic DNS setup.")
                    Else
                        ' Any other reply also sets DYDNSConfigError, which suspends updates.
                        WriteMon("Warning", "Dynamic DNS update failed with error: " & DYNDNSResult)
                        WriteMon("Warning", "The update process has been suspended until the configuration in setup is updated with the correct information.")
                        DYDNSConfigError = True
                    End If
                End If
            Catch ex As Exception
                WriteMon("Error", "During Dynamic DNS Update: " & ex.Message)
            End Try
        End If
    End Sub


#Region "Thermostat Polling"

    Sub KickThermPoll()
        ' Restarts the one-shot timer so the first poll comes 3 s from now.
        ThermTimer.Enabled = False
        ThermTimer.Interval = 3000
        ThermTimer.AutoReset = False
        ThermTimer.Enabled = True
    End Sub

    Sub StartThermPolling()
        ' Re-arms the one-shot timer for 60 s; ThermProc calls this at the end of each run.
        ThermTimer.Enabled = False
        ThermTimer.Interval = 60000
        ThermTimer.AutoReset = False
        ThermTimer.Enabled = True
    End Sub


    Private Sub ThermTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ThermTimer.Elapsed
        ' Runs on a thread-pool thread, concurrently with the StartUp loop.
        ThermProc()
    End Sub

    ''' <summary>
    ''' For each device flagged MISC_Device_Polls, finds the first device type whose dev_type
    ''' matches. It skips types without the RunTimer attribute and devices flagged NOSCRIPT, then
    ''' reads "pollrate" from the type's script. tag1 holds the last pollrate seen and tag counts
    ''' down one per run; at zero, the script's GetTemp runs and tag reloads from tag1.
    ''' </summary>
    Private Sub ThermProc()
        Dim ev As clsDeviceEnumeration
        Dim dt As DeviceType
        Dim dv As DeviceClass = Nothing
        Dim poll As Short
        Dim S As String = ""
        Dim runscr As clsRunScript
        ' With On Error Resume Next, any failing statement, such as a script call, is skipped and
        ' processing continues with the next statement and device.
        On Error Resume Next
        'currently the only devices that poll are t-stats with pollrate properties.

        If gInShutDown = True Then
            ' These early exits do not re-arm the timer. Polling then stops until KickThermPoll or
            ' StartThermPolling is called again.
            Exit Sub
        End If

        If DeviceListSL.Count = 0 Then
            Exit Sub
        End If

        ev = DV_Request(DeviceList_Request.Get_Enumerator)
        Do While Not ev.Finished

            dv = ev.GetNext
            If dv Is Nothing Then Continue Do

            If (dv.misc And Enums.DeviceExtraDataPropertyMask.MISC_Device_Polls) <> Enums.DeviceExtraDataPropertyMask.MISC_Device_Polls Then
                Continue Do
            End If

            For Each dt In DeviceTypes

                'get device type object by matching to device type string
                If dt.dev_type = dv.dev_type_string Then

                    'here we found the corresponding devicetype for this device device class
                    'now run the pollrate script if time has passed
                    'one hour works well for electrimeters

                    'first check, does the object implement polling by checking for the RunTimer attribute (i.e. the first bit)
                    If (dt.Attributes And (Enums.DeviceTypeAttributeMask.RunTimer)) = 0 Then

                        ' Continue Do leaves the type loop and moves on to the next device.
                        Continue Do
                    End If
                    'object implements polling, does the user wish to poll it?
                    'sees if 'pollrate' is defined in the device type config and gets its value.
                    'the pollrate value is the interval in minutes the defined script will run at.

                    If (dv.misc And Enums.DeviceExtraDataPropertyMask.MISC_DEVICE_NOSCRIPT) <> 0 Then Continue Do

                    S = GetConfig(gExePath & "\scripts\" & dt.script, "pollrate")
                    If S = "" Then
                        'not defined, forget it, we already checked to see if the device type implements the polling mechanism (timerfunc)
                        'and we know it does but the user didn't configure it

                        GoTo checkit
                    End If

                    ' Val turns a non-numeric pollrate into 0. A tag1 of 0 reloads the countdown
                    ' with 0 after the next poll, which stops further GetTemp runs for that
                    ' device.
                    poll = Val(S)
                    If dv.tag1 <> poll Then
                        'they differ, update in memory record of what we think the current pollrate is.
                        dv.tag1 = poll

                        ' Setting tag to 1 makes the countdown below reach 0 in this same run, so
                        ' a new or changed rate polls at once.
                        dv.tag = 1


                        ' if the device type exists, see if the user configures the thermostat
                        ' for cooling.  if so, set a flag so users can tell their UI pages they
                        ' can display cooling information
                        dv.supports_cool_setpoint = False
                        ' The SupportsCoolSetPoint script function runs synchronously, with a 60 s
                        ' limit unless gNoScriptTimeout is set. A result of 1 turns on
                        ' supports_cool_setpoint.
                        runscr = New clsRunScript
                        runscr._name = dt.script
                        runscr._func = "SupportsCoolSetPoint"
                        runscr._parm1 = dv.hc & dv.dc
                        runscr._state = Nothing
                        runscr._phone_line = 1 ' not used for non events/devices, only for Userphone ringing processing
                        runscr._host = "" ' could pass host, but no user ui connected directly.
                        If gNoScriptTimeout Then
                            runscr._timeout = -1
                        Else
                            runscr._timeout = 60000
                        End If
                        runscr._allow_ui = True
                        runscr._Threaded = False
                        runscr.RunHSScript()
                        If runscr._result = 1 Then dv.supports_cool_setpoint = True

                    End If
                    ' Example: pollrate 5 sets tag1 = 5 and tag = 1. This run counts tag down to
                    ' 0, runs GetTemp and reloads tag to 5. After that GetTemp runs on every fifth
                    ' run, each about 60 s plus processing time apart.
                    If dv.tag <> 0 Then
                        'poll it periodically and run risk of overrun
                        dv.tag = dv.tag - 1
                        If dv.tag = 0 Then
                            runscr = New clsRunScript
                            runscr._name = dt.script
                            runscr._func = "GetTemp"
                            runscr._parm1 = dv.hc & dv.dc
                            runscr._state = Nothing
                            runscr._phone_line = 1 ' not used for non events/devices, only for Userphone ringing processing
                            runscr._host = "" ' could pass host, but no user ui connected directly.
                            runscr._allow_ui = True
                            runscr._Threaded = False
                            If gNoScriptTimeout Then
                                runscr._timeout = -1
                            Else
                                runscr._timeout = 60000
                            End If
                            runscr.RunHSScript()

                            dv.tag = dv.tag1
                        End If
                    Else

                    End If

checkit:
                    Exit For

                End If
            Next dt

        Loop

        ' The one-shot timer is re-armed only after the run finishes, so runs never overlap and
        ' the gap between them is 60 s plus processing time.
        StartThermPolling()
    End Sub

#End Region

    ''' <summary>
    ''' Set by ShutDown so the StartUp loop does not raise StartShutdown back to the host that asked
    ''' for the shutdown.
    ''' </summary>
    Private HostAskedShutdown As Boolean

    Public Sub ShutDown()
        HostAskedShutdown = True
        ' Only flags the request; the StartUp loop performs the actual shutdown. gShutDownComplete
        ' is cleared only when no shutdown is already in progress, so a repeated call does not
        ' reset a finished shutdown.
        If Not gInShutDown Then gShutDownComplete = False
        gStartShutdown = True
    End Sub

    Public Sub ShutDownApp()
        ' Shuts down the application - all plug-ins, processes, threads, classes etc
        Dim imDone As Boolean = False
        ' Shuts down in a fixed order: settings and device state are saved, the shutdown script
        ' runs, then plug-ins, Z-Wave, the database, the event thread, the web server, email,
        ' worker threads, the phone, compatibility processes and finally logging. Each step has
        ' its own Try, so one failure does not stop the rest.
        If gInShutDown Then
            'We've made it here twice, already........
            Exit Sub
        End If

        WriteMon("Shutdown", "Application shutdown at " & Now())
        ' The flag is set before any work, so a second call returns at the check above.
        gInShutDown = True

        Try
            SaveSettings()
        Catch ex As Exception

        End Try
        Try
            SaveDeviceState()
        Catch ex As Exception

        End Try

        ' run the shutdown script
        WriteMon("Shutdown", "Running shutdown script ...")
        Try
            If My.Computer.FileSystem.FileExists(gExePath & "\scripts\shutdown.vb") Then
                TriggerRunScript("shutdown.vb", True, 0, "", True, "Shutdown")
            ElseIf My.Computer.FileSystem.FileExists(gExePath & "\scripts\shutdown.vbs") Then
                TriggerRunScript("shutdown.vbs", True, 0, "", True, "Shutdown")

            ElseIf My.Computer.FileSystem.FileExists(gExePath & "\scripts\shutdown.txt") Then
                TriggerRunScript("shutdown.txt", True, 0, "", True, "Shutdown")

            Else
                'Skip this - if the startup script was run, then this was created. It will automatically run
                'for our event script if it exists.
            End If
        Catch ex As Exception

        End Try
        WriteMon("Shutdown", "Shutdown Script Completed")

        ' shutdown scripting
        Try
            ShutdownScripting()
        Catch ex As Exception

        End Try

        Try
            ' shutdown the web check timer
            gHSPI.StopCheckTimer()
        Catch Ex As Exception

        End Try

        WriteMon("Shutdown", "Removing Plug-in Links...")
        Try
            gWebServer.RemovePluginLinks()
        Catch ex As Exception

        End Try
        WriteMon("Shutdown", "Removing all Callbacks...")
        Try
            RemoveAllCallbacks()
        Catch ex As Exception

        End Try

        ' shutdown plugins
        WriteMon("Shutdown", "Shutting down plug-ins ...")

        ' allow events
        Application.DoEvents()

        ' shutdown x10
        Try
            gHSPI.ShutDownX10()
        Catch ex As Exception

        End Try
        Try
            gHSPI.ShutDownIR()
        Catch ex As Exception
        End Try
        Try
            gHSPI.ShutdownIO()
        Catch ex As Exception
        End Try

        Try
            If gZwave Is Nothing Then
                GoTo skip_z_wave
            End If
            If gZwaveInitialized Then
                WriteMon("Shutdown", "Shutting down Z-Wave ...")
                ' allow events
                Application.DoEvents()
                ' The Z-Wave poll and exec threads are aborted, then given 1 s of message pumping
                ' before ShutDown_ZWave is called.
                gZwave.PollThread.Abort()
                Application.DoEvents()
                gZwave.ExecThread.Abort()
                ' allow events
                Application.DoEvents()

                For i As Integer = 1 To 10
                    Application.DoEvents()
                    Thread.Sleep(100)
                Next
                gZwave.ShutDown_ZWave()
                'allow events
                Application.DoEvents()
            End If

skip_z_wave:

        Catch ex As Exception

        End Try


        ' shutdown database
        Try
            WriteMon("Shutdown", "Shutting down database...")
            ' The item-save thread stops before the final full save below.
            AlvoTra.Database_Utils.StopSaveItemThread()
        Catch ex As Exception

        End Try
        Try
            If (Not AlvoTra.Database_Utils.SaveConfigDBReal(gConfigFilename, False, DBSaveWhat.Everything)) Then
                WriteMon("Database", "The system configuration was NOT saved successfully.")
                System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception
            WriteMon("Database", "(EX2)The system configuration was NOT saved successfully: " & ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try

        ' Save the current device status before allowing
        ' any other shutdown activities through
        WriteMon("Shutdown", "Saving device status ...")
        ' allow events
        Application.DoEvents()
        Application.DoEvents()
        Try
            ' Device state is saved a second time, after the database save.
            SaveDeviceState()
        Catch ex As Exception

        End Try

        ' Written unconditionally, even when the saves above failed.
        SaveConfigSetting("AutoHome", "Settings", "gLastShutdownOK", "True")

        'abort event thread

        Try
            ' Waits up to 2000 DoEvents passes for the event thread to reach Aborted or Stopped.
            ' There is no sleep between passes, so the wait time depends on message load.
            EventTriggerEvalThread.Abort()
            Dim i As Short

            i = 0
            Do While i < 2000
                i += 1
                If EventTriggerEvalThread.ThreadState = System.Threading.ThreadState.Aborted Or EventTriggerEvalThread.ThreadState = System.Threading.ThreadState.Stopped Then
                    Exit Do
                End If
                Application.DoEvents()
            Loop
        Catch ex As Exception

        End Try

        ASCIIControl.StopRunning()
        Try
            ' kill the web server
            WriteMon("Shutdown", "Shutting down web server ...")

            gWebServer.StopHTTPServer()

        Catch ex As Exception

        End Try

        Try
            ' kill email
            WriteMon("Shutdown", "Shutting down email ...")

            gPOPMail.ShutdownPOPClient()
        Catch ex As Exception

        End Try

        Try
            WriteMon("Shutdown", "Shutting down threads ...")
        Catch ex As Exception

        End Try

        ' NOTE: These threads are created in this class.
        ' They are NOT created using the Thread pooling
        ' process.
        Try
            ' kill threads
            HTTPServerThread.Abort()
            ' All thread aborts share one Try. An exception here, for example from a thread that
            ' was never created, skips the remaining aborts.
            gSendEmail.gSendMailThread.Abort()
            If gPOPMail.PopThread Is Nothing Then
                GoTo no_pop_thread
            End If
            gPOPMail.PopThread.Abort()
no_pop_thread:

        Catch ex As Exception
        End Try


        'MapiSup process shutdown code
        Try
            ' The MAPISup process is killed only when the POP client created mapi_form.
            If gPOPMail.mapi_form Is Nothing Then
            Else
                KillUnmanagedProcess("MAPISup", 0)
            End If
        Catch ex As Exception
        End Try

        ' allow events
        Application.DoEvents()

        ' kill phone
        Try
            If gPhoneApp Is Nothing Then

            Else
                If gPhoneApp.NumLines > 0 Then
                    WriteMon("Shutdown", "Shutting down Phone ...")
                    gPhoneApp.ShutDown()
                End If
            End If
        Catch ex As Exception

        End Try

        ' allow events
        Application.DoEvents()

        Try
            ' kill hsphone interface
            ghsp = Nothing
        Catch ex As Exception

        End Try
        Try
            hsiface = Nothing
        Catch ex As Exception

        End Try
        Try
            cp = Nothing
        Catch ex As Exception

        End Try
        Try
            gHSPI.ShutdownHSCompatibility()
        Catch ex As Exception

        End Try
        ' allow events
        Application.DoEvents()
        Try
            ' kill any remaining processes
            KillUnmanagedProcess("hs_compatibility", 5000)
        Catch ex As Exception

        End Try

        Try
            WriteMon("Shutdown", "-------------------------------------------------------------------")
            WriteMon("Shutdown", "             BravoBex Successfully Shut Down Now                   ")
            WriteMon("Shutdown", "-------------------------------------------------------------------")
            If gLogSystem IsNot Nothing Then gLogSystem.ShutdownLogging()
        Catch ex As Exception

        End Try

        ' The log thread is aborted first, so it cannot run at the same time as the final flush.
        ' Whatever is still buffered, including the shutdown banner, is then written by this
        ' thread.
        gLogThread.Abort()
        Try
            FlushLog()
        Catch ex As Exception

        End Try
        Try
            RaiseEvent ShutdownComplete()
        Catch ex As Exception

        End Try
        ' Set last, so IsShutdown returns True only after every step above has run.
        gShutDownComplete = True

    End Sub

    Public Function IsShutdown() As Boolean
        Return gShutDownComplete
    End Function

    Public Function GetServerHost() As String
        Return gServerHost
    End Function
#End Region

#Region "REMOTING SERVER ROUTINES"

    'this allows multiple clients
    'this will startup the tcp channel for listening for connections
    'MUST run this when your server app starts!!

    'This method sets up the CLIENT ui remoting for the app.
    Public Sub StartClientRemoting()

        ' The remoting stuff is moved to a seperate function to
        ' allow easier migration from req/reply model to pub/sub

        Try
            ' In service mode, StartAdminRemoting has already added this handler, since Init calls
            ' it before StartUp. Skipping it here keeps each event from being handled twice.
            If RunningAsService = False Then
                AddHandler Belikov.GenuineChannels.DotNetRemotingLayer.GenuineGlobalEventProvider.GenuineChannelsGlobalEvent, AddressOf GenuineChannelsEventHandler
            Else
            End If

            Dim props2 As IDictionary = New Hashtable
            ' The channel name "remote" is what GenuineChannelsEventHandler matches to label
            ' connections from UI clients.
            props2("port") = 8737
            props2("name") = "remote"
            props2("priority") = 100
            props2("MaxTimeSpanToReconnect") = 5000
            props2("PersistentConnectionSendPingAfterInactivity") = 20000
            Dim sinkProvider2 As System.Runtime.Remoting.Channels.BinaryServerFormatterSinkProvider = Belikov.GenuineChannels.GenuineUtility.GetDefaultServerSinkChain()
            Dim clientSinkProvider2 As System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider = New System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider

            Dim hashForTransportContext2 As IDictionary = New Hashtable
            Dim ctx2 As Belikov.GenuineChannels.TransportContext.ITransportContext = Belikov.GenuineChannels.TransportContext.TransportContextServices.CreateDefaultTcpContext(hashForTransportContext2, Nothing)
            ctx2.IParameterProvider(Belikov.GenuineChannels.Parameters.GenuineParameter.PersistentConnectionSendPingAfterInactivity) = TimeSpan.FromSeconds(5)

            ' Caps the GenuineChannels thread pool, which is shared by every channel in the
            ' process, at 40 threads.
            Belikov.GenuineChannels.Utilities.GenuineThreadPool.MaximumThreads = 40

            ' hsiface is published as hs_server.rem before the channel is registered, so it must
            ' already exist when this runs.
            RemotingServices.Marshal(hsiface, "hs_server.rem")

            app_channel = New Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel(props2, clientSinkProvider2, sinkProvider2)
            'registration!!
            ChannelServices.RegisterChannel(app_channel, False)

        Catch ex As Exception
            WriteMon("Error", "Initializing remoting: " & ex.Message)
        End Try

    End Sub

    'This event handler is the main collector for remoting events from the GenuineChannels 
    ' process, we can split these out to their own individual event handlers later to make
    ' it easier to read.
    Public Shared Sub GenuineChannelsEventHandler(ByVal sender As Object, ByVal e As Belikov.GenuineChannels.DotNetRemotingLayer.GenuineEventArgs)
        ' Shared handler for GenuineChannels global events from every channel. Connect and
        ' disconnect events are labelled by the name of the accepting channel: "remote", "speech"
        ' or "remote_admin". Any other channel name logs nothing. Every other event type goes only
        ' to fDEBUG_GC, with its extra info and exception message when these are readable.
        fDEBUG_GC("GC Event type: " & e.EventType.ToString)
        Try
            Select Case e.EventType
                Case Belikov.GenuineChannels.DotNetRemotingLayer.GenuineEventType.HostConnected 'a new productive instance of IHostInformation is established
                    'we can use a lot of this info later for authentication stuff etc.....
                    Dim psa As System.Net.IPEndPoint = CType(e.HostInformation.PhysicalAddress, System.Net.IPEndPoint)
                    Dim chan_string As String = ""
                    Dim h As Belikov.GenuineChannels.Receiving.GenuineReceivingHandler = e.HostInformation.ITransportContext.IIncomingStreamHandler 'Getting ITransportUser for caller....
                    Dim ch As Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel = DirectCast(h.DefaultTransportUser, Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel) 'Getting transport user (accepting channel)
                    chan_string = ch.ChannelName
                    Select Case chan_string
                        Case "remote"
                            WriteMon("Network", "Remote client connected from: " & psa.Address.ToString)
                        Case "speech"
                            WriteMon("Network", "Speaker client connected from: " & psa.Address.ToString)
                        Case "remote_admin"
                            WriteMon("Network", "Remote Admin client connected from: " & psa.Address.ToString)
                    End Select

                Case Belikov.GenuineChannels.DotNetRemotingLayer.GenuineEventType.HostDisconnected 'an instance of IHostInformation is closed
                    Dim chan_string As String = ""
                    Dim hi As System.Net.IPEndPoint = CType(e.HostInformation.PhysicalAddress, System.Net.IPEndPoint)
                    Dim h As Belikov.GenuineChannels.Receiving.GenuineReceivingHandler = e.HostInformation.ITransportContext.IIncomingStreamHandler 'Getting ITransportUser for caller....
                    Dim ch As Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel = DirectCast(h.DefaultTransportUser, Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel) 'Getting transport user (accepting channel)
                    chan_string = ch.ChannelName
                    Select Case chan_string
                        Case "remote"
                            WriteMon("Network", "Remote client disconnected")
                        Case "speech"
                            WriteMon("Network", "Remote Speaker Client disconnected from " & hi.Address.ToString)
                            Try
                                ' A failed RemoveHost is ignored. SpeakDone is then called outside
                                ' the inner Try, so an exception from it reaches the outer handler
                                ' and is logged as a warning.
                                gSpeech.REMSpeech.RemoveHost(e.HostInformation.Uri, "")
                            Catch ex As Exception

                            End Try
                            gSpeech.REMSpeech.SpeakDone(e.HostInformation.Uri, "") 'unblock admin process when quitting
                        Case "remote_admin"
                            WriteMon("Network", "Remote Admin client disconnected")
                    End Select
                Case Else
                    Dim et As String = e.EventType.ToString
                    Dim ai As String = ""
                    Try
                        ai = e.AdditionalInfo.ToString
                    Catch ex As Exception
                        ai = ""
                    End Try
                    Dim se As String = ""
                    Try
                        If Not e.SourceException Is Nothing Then
                            se = e.SourceException.Message
                        End If
                    Catch ex As Exception
                        se = ""
                    End Try
                    fDEBUG_GC("Type=" & et & ", Additional=" & ai & ", SE.Message=" & se)

            End Select
        Catch ex As Exception
            WriteMon("Warning", "In remoting event handler: " & ex.Message)

        End Try

    End Sub

    Public Sub StartAdminRemoting()
        Try
            ' Opens channel "remote_admin" on TCP port 8739 and publishes this instance as
            ' admin_server.rem. Because of the lifetime override, its lease never expires.
            AddHandler Belikov.GenuineChannels.DotNetRemotingLayer.GenuineGlobalEventProvider.GenuineChannelsGlobalEvent, AddressOf GenuineChannelsEventHandler

            Dim props4 As IDictionary = New Hashtable
            props4("port") = 8739
            props4("name") = "remote_admin"
            props4("priority") = 100
            props4("MaxTimeSpanToReconnect") = 5000
            Dim sinkProvider4 As System.Runtime.Remoting.Channels.BinaryServerFormatterSinkProvider = Belikov.GenuineChannels.GenuineUtility.GetDefaultServerSinkChain()
            Dim clientSinkProvider4 As System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider = New System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider
            admin_channel = New Belikov.GenuineChannels.GenuineTcp.GenuineTcpChannel(props4, clientSinkProvider4, sinkProvider4)
            Dim hashForTransportContext4 As IDictionary = New Hashtable
            Dim ctx4 As Belikov.GenuineChannels.TransportContext.ITransportContext = Belikov.GenuineChannels.TransportContext.TransportContextServices.CreateDefaultTcpContext(hashForTransportContext4, Nothing)
            ctx4.IParameterProvider(Belikov.GenuineChannels.Parameters.GenuineParameter.PersistentConnectionSendPingAfterInactivity) = TimeSpan.FromSeconds(5)
            ChannelServices.RegisterChannel(admin_channel, False)
            RemotingServices.Marshal(Me, "admin_server.rem")
        Catch ex As Exception
            WriteMon("Error", "Initializing remoting: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "REMOTING CLIENT ROUTINES"

    'Connects to the remoting server.
    Public Sub Connect()
        Try
            Dim srvr As IAdminMessageReceiver
            ' Meant to be called by an admin client through the admin channel.
            ' FetchCurrentRemoteUri returns the caller's URI for the current remote call, so the
            ' proxy points back to that caller's RemoteReceiver.rem.
            Dim srvrURI As String = Belikov.GenuineChannels.GenuineUtility.FetchCurrentRemoteUri & "/RemoteReceiver.rem"


            ' Activator.GetObject only builds a proxy and does not contact the remote end. An
            ' unreachable client therefore shows up only later, as swallowed errors in the
            ' forwarding methods.
            srvr = DirectCast(Activator.GetObject(GetType(IAdminMessageReceiver), srvrURI), IAdminMessageReceiver)
            admin_client = Nothing
            ' A new holder replaces the old one instead of updating it, and it is marked valid.
            ' From then on the routing methods send notifications to this client instead of
            ' raising events.
            admin_client = New AdminObjectHolder
            admin_client.admin_client = srvr
            admin_client.valid = True

        Catch ex As Exception
            WriteMon("Error", "Admin client attempted to connect: " & ex.Message)
        End Try
    End Sub


#End Region

End Class
