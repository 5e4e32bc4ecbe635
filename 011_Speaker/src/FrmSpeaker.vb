' Runs the speaker client's main window. At load it reads settings and sets up text-to-speech and
' recognition, the media and wave players, a tray icon and a balloon notifier, then builds a TCP
' service client that uses this form to receive the server's calls. Connecting happens on a worker
' thread guarded by ConnectRunning, and the status texts "Connected" and "Not Connected" passed
' through UpdateStatus switch the icons, ConnectionStatus and the reconnect timer. Server calls
' such as SpeakText, PlayWaveFile and MEDIAPlay are marshalled onto the UI thread and fetch audio
' into a local wave_files cache in chunks. Timers then poll for completion and report SpeakDone
' back, while balloon messages go through a synchronized queue drained by a background thread that
' waits on a shared ManualResetEvent.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
Imports HomeSeerAPI
Imports SpeechLib
Imports HSCF.Communication.ScsServices.Client
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

''' <summary>
''' Most interface members follow one pattern: a public entry checks InvokeRequired and, when on
''' another thread, calls its ...Local twin through Control.Invoke with a matching delegate, so
''' every control is touched only on the UI thread.
''' </summary>
<Serializable()> Public Class FrmSpeaker
    Implements IFromSpeaker


    ''' <summary>
    ''' One queued balloon, holding a title and a body; SendMessage and SpeakTextLocal produce these
    ''' and NotifyThreadProc consumes them.
    ''' </summary>
    Private Class NotifyItem
        Public title As String
        Public message As String
    End Class
    ''' <summary>
    ''' Declared WithEvents so client_Disconnected runs when the transport drops; it is created at
    ''' the end of Form1_Load and opened only in ConnectLocalProc.
    ''' </summary>
    Private WithEvents client As IScsServiceClient(Of ISpeechAPI)

    ''' <summary>
    ''' Tells NotifyThreadProc that the queue has items; producers enqueue first and then Set, and
    ''' the consumer Resets before rechecking the count, so no Set is lost.
    ''' </summary>
    Public Shared MREV_Notify As New ManualResetEvent(False)
    ''' <summary>
    ''' Wrapped by Queue.Synchronized because it is written from whatever thread calls SendMessage
    ''' or SpeakTextLocal and read by the notification thread.
    ''' </summary>
    Private NotifyQ As Queue = Queue.Synchronized(New Queue)

    Private NotifyThread As System.Threading.Thread
    ''' <summary>
    ''' Largest piece, in characters, that GetFileFromServer asks for in one GetFilePart call;
    ''' larger files are fetched in slices of this size.
    ''' </summary>
    Private Const CHANNEL_BUFFER_SIZE As Integer = 100000

    ''' <summary>
    ''' Set in Form1_Load; code in this class logs through ThisForm.WriteLog using this shared
    ''' reference.
    ''' </summary>
    Public Shared ThisForm As FrmSpeaker
    Dim MediaFilename As String

    'Notification Area
    Private contextMenu1 As ContextMenu
    ''' <summary>
    ''' Balloon timings passed to taskbarNotifier1.Show; these initial values hold only until
    ''' Form1_Load reads the ini settings, whose defaults differ (6000 for stay and 1000 for hide).
    ''' </summary>
    Private NTimeToShow As Integer = 300 'milliseconds
    Private NTimeToStay As Integer = 5000 'how long will the balloon remain visible
    Private NTimeToHide As Integer = 500  'time it takesto disappear in milliseconds
    Private NTitleFontName As String = "Tahoma"
    ''' <summary>
    ''' Font sizes are kept as strings: Val returns a number that is stored back as text, and CSng
    ''' later turns it into the pixel size of each font.
    ''' </summary>
    Private NTitleFontSize As String = 12
    Private NContentFontName As String = "Tahoma"
    Private NContentFontSize As String = 12

    ''' <summary>
    ''' TmrCheckSpeaking and gWavePlayerTimer poll every 200 ms once speech or a wave starts,
    ''' TimerConnect drives automatic reconnects, gValidConnectionTimer checks the server's view of
    ''' the link each minute, and gStartupTimer hides the window once shortly after load.
    ''' </summary>
    Private WithEvents TmrCheckSpeaking As New System.Windows.Forms.Timer
    Public WithEvents gStartupTimer As New System.Windows.Forms.Timer
    Private WithEvents gWavePlayerTimer As New System.Windows.Forms.Timer
    Private WithEvents TimerConnect As New System.Windows.Forms.Timer
    Private WithEvents ConfigChangeTimer As New System.Windows.Forms.Timer
    Private WithEvents gValidConnectionTimer As New System.Windows.Forms.Timer

    ''' <summary>
    ''' Shared loop variable for the voice and device enumerations in Form1_Load, SetVoiceLocal and
    ''' SpeakToFile.
    ''' </summary>
    Dim Token As ISpeechObjectToken
    ''' <summary>
    ''' Separate speech objects used only by SpeakToFile, so rendering to a file does not redirect
    ''' the output of the main gsapi engine.
    ''' </summary>
    Private spTemp As sapi
    Private spFile As SpFileStream
    Private spVoice As SpVoice

    ''' <summary>
    ''' Set only by UpdateStatusLocal; gValidConnectionTimer queries the server only while this
    ''' reads MODE_CONNECTED.
    ''' </summary>
    Public ConnectionStatus As connection_modes

    Friend WithEvents NotifyMenuExit As System.Windows.Forms.MenuItem
    Friend WithEvents NotifyMenuRestore As System.Windows.Forms.MenuItem
    Friend WithEvents notifyIcon1 As NotifyIcon
    Private WithEvents taskbarNotifier1 As TaskBarNotifierPhone

    ''' <summary>
    ''' Wave file wrapper opened on speaker_start.wav in InitAudio; GetVolumeLocal and
    ''' SetVolumeLocal read and write the output volume through it.
    ''' </summary>
    Public gWaveFileVolume As WaveFile

    ''' <summary>
    ''' Server address picked in Form1_Load (loopback when gConnectLocal is set); it is used for the
    ''' endpoint and, in ConnectLocalProc, to decide which IP is reported to the server.
    ''' </summary>
    Dim svr As String = ""

    Public gHSPI As New ClsHSPI

    Private ConnectImageRed, ConnectImageGreen, PicMuteRed, PicMuteGreen As System.Drawing.Image
    ''' <summary>
    ''' True while ConnectLocalProc runs; both ConnectLocal and ConnectLocalProc return at once when
    ''' it is set, and each exit path of ConnectLocalProc clears it.
    ''' </summary>
    Private ConnectRunning As Boolean

    Private ListenImageRed As Image
    Private ListenImageGreen As Image

    ''' <summary>
    ''' Returning Nothing gives this object an unlimited remoting lease, so a long-lived remote
    ''' reference to the form does not expire.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' The red icon marks the disconnected state; UpdateStatusLocal switches between this and
    ''' IconNormal.
    ''' </summary>
    Friend Sub IconRed()
        notifyIcon1.Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")
        Me.Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")

    End Sub

    Friend Sub IconNormal()
        notifyIcon1.Icon = GetEmbeddedIcon("Speaker.W95MBX04.ICO")
        Me.Icon = GetEmbeddedIcon("Speaker.W95MBX04.ICO")
    End Sub

    Public Delegate Sub ShowNotificationDelegate(ByVal sTitle As String, ByVal sMsg As String)

    ''' <summary>
    ''' Called from the notification thread, so it hands the balloon to the UI thread with a
    ''' blocking Invoke; any failure, including a form that is already gone, is swallowed.
    ''' </summary>
    Private Sub ShowNotification(ByVal sTitle As String, ByVal sMsg As String)
        Try

            If Me.InvokeRequired Then
                Me.Invoke(New ShowNotificationDelegate(AddressOf ShowNotificationLocal), New Object() {sTitle, sMsg})
            Else
                ShowNotificationLocal(sTitle, sMsg)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Picks the title color from the lowercased title: a title containing "error" is red,
    ''' otherwise one containing "warning" is orange, otherwise green. For example, "HomeSeer
    ''' Message" shows in green.
    ''' </summary>
    Private Sub ShowNotificationLocal(ByVal sTitle As String, ByVal sMsg As String)
        Try
            If InStr(sTitle.ToLower, "error") Then
                taskbarNotifier1.NormalTitleColor = Color.Red
            ElseIf InStr(sTitle.ToLower, "warning") Then
                taskbarNotifier1.NormalTitleColor = Color.Orange
            Else
                taskbarNotifier1.NormalTitleColor = Color.Green
            End If
            taskbarNotifier1.Show(sTitle, sMsg, NTimeToShow, NTimeToStay, NTimeToHide)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closing the window ends the whole process through TerminateApp, which first saves the
    ''' geometry and removes the tray icon.
    ''' </summary>
    Private Sub FrmSpeaker_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        TerminateApp()
    End Sub


    ''' <summary>
    ''' Shows the message and stack trace of an exception no other handler caught in a modal
    ''' FrmError.
    ''' </summary>
    Private Sub MYExceptionHandler(sender As Object, e As UnhandledExceptionEventArgs)

        Dim exc As Exception
        exc = e.ExceptionObject

        Dim errorForm As New FrmError

        errorForm.TxtMessage.Text = exc.Message & vbCrLf & exc.StackTrace

        errorForm.ShowDialog()

    End Sub

    ''' <summary>
    ''' Handles exceptions thrown on the Windows Forms message loop, using the same display as
    ''' MYExceptionHandler.
    ''' </summary>
    Private Sub MYThreadHandler(sender As Object, e As Threading.ThreadExceptionEventArgs)

        Dim exc As Exception
        exc = e.Exception

        Dim errorForm As New FrmError

        errorForm.TxtMessage.Text = exc.Message & vbCrLf & exc.StackTrace

        errorForm.ShowDialog()


    End Sub

    ''' <summary>
    ''' Each stage has its own Try, so a failure is reported with MsgBox or WriteLog and startup
    ''' continues. Settings are restored before the voice, device and player setup that reads them.
    ''' The service client is only built here; the actual connection starts later from TimerConnect
    ''' or the Connect button.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim sPath As String
        Dim i As Integer

        Try

            ' Objects used by SpeakToFile; if the speech library is missing, the error is logged
            ' and the rest of startup still runs.
            spTemp = New sapi
            spFile = New SpFileStream
            spVoice = New SpVoice
 
        Catch ex As Exception
            WriteLog("Error initializing voice recognition, maybe not installed?: " & ex.Message)
        End Try


        Try
            HSC = New CAPI2.Spkr_Connect

        Catch ex As Exception
        End Try

        Try

            ' Strips the executable name to get its folder: for X:\app\speaker.exe, InStrRev finds
            ' the last separator and Mid keeps X:\app.
            sPath = System.Windows.Forms.Application.ExecutablePath
            i = InStrRev(sPath, IO.Path.DirectorySeparatorChar)
            sPath = Mid(sPath, 1, i - 1)

            System.Threading.Thread.CurrentThread.Name = "Speaker Main"

            Try

                Dim currentDomain As AppDomain = AppDomain.CurrentDomain
                ' Add the event handler for handling UI thread exceptions to the event.
                AddHandler currentDomain.UnhandledException, AddressOf MYExceptionHandler

                ' Add the event handler for handling non-UI thread exceptions to the event. 
                AddHandler Application.ThreadException, AddressOf MYThreadHandler

            Catch ex2 As Exception

            End Try

            'NotificationArea
            taskbarNotifier1 = New TaskBarNotifierPhone()

            Try
                ' The skin bitmaps are files expected beside the executable; a missing one is only
                ' logged.
                If My.Computer.FileSystem.FileExists(sPath & "\NotifySkinPhone.bmp") Then
                    taskbarNotifier1.SetBackgroundBitmap(New Bitmap(FixPath(sPath & "\NotifySkinPhone.bmp")), Color.FromArgb(255, 0, 255))
                Else
                    WriteLog("Error setting background bitmaps for speaker app tray balloons - check your installation: " & sPath & "\NotifySkinPhone.bmp does not exist")
                End If


                If My.Computer.FileSystem.FileExists(sPath & "\NotifyClose.bmp") Then
                    taskbarNotifier1.SetCloseBitmap(New Bitmap(FixPath(sPath & "\NotifyClose.bmp")), Color.FromArgb(255, 0, 255), New Point(205, 5))
                Else
                    WriteLog("Error setting background bitmaps for speaker app tray balloons - check your installation: " & sPath & "\NotifyClose.bmp does not exist")
                End If

            Catch ex As Exception
                WriteLog("Error setting background bitmaps for speaker app tray balloons - check your installation: " & ex.Message)
            End Try

            Try
                'The content text will be displayed in this rectangle
                ' Target itself is not the only clickable area for raising TextClick, CaptionClick and CloseClick events
                ' TextClick and CaptionClick events
                taskbarNotifier1.TitleRectangle = New Rectangle(50, -1, 160, 25)
                taskbarNotifier1.TextRectangle = New Rectangle(5, 24, 220, 40)

                taskbarNotifier1.TextClickEnabled = False
                taskbarNotifier1.TitleClickEnabled = False
            Catch ex As Exception

            End Try

            ' Starts with the red icon because no connection exists yet.
            Me.Icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")

            ' gWorkingDir must be set before CheckFilePaths, InitAudio and GetFileFromServer,
            ' which build their paths under it.
            gWorkingDir = System.Windows.Forms.Application.StartupPath


            Try
                RestoreSettings()

                ' Val reads leading digits and yields 0 for non-numeric text, so a bad ini value
                ' gives a zero timing rather than an exception.
                NTimeToShow = CInt(Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTimeToShow", "300").Trim))
                NTimeToStay = CInt(Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTimeToStay", "6000").Trim))
                NTimeToHide = CInt(Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTimeToHide", "1000").Trim))

                NTitleFontName = GetINISetting("HomeSeer Speaker", "Default-Settings", "NTitleFontName", "Tahoma").Trim
                NTitleFontSize = Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NTitleFontSize", "12").Trim)
                NContentFontName = GetINISetting("HomeSeer Speaker", "Default-Settings", "NContentFontName", "Tahoma").Trim
                NContentFontSize = Val(GetINISetting("HomeSeer Speaker", "Default-Settings", "NContentFontSize", "12").Trim)

                taskbarNotifier1.NormalTitleFont = New Font(NTitleFontName, CSng(NTitleFontSize), FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Pixel)
                taskbarNotifier1.NormalContentFont = New Font(NContentFontName, CSng(NContentFontSize), FontStyle.Regular, GraphicsUnit.Pixel)

            Catch ex As Exception
                MsgBox("Load Error getting settings: " & ex.Message)
            End Try

            'Main Form
            Try
                ' The host name, together with gInstanceName, is how this speaker identifies
                ' itself in Connect, WaveDone, SpeakDone and IsHostConnected.
                Dim hostname As String = Dns.GetHostName()
                ' Then using that name, find ip...
                Dim ipHostInfo As System.Net.IPHostEntry = Dns.GetHostEntry(hostname)

                gLocalHostName = hostname

                If gConnectLocal Then
                    gLocalIP = "127.0.0.1"
                Else
                    gLocalIP = gServer
                End If

                ' gLocalIP ends up as the first IPv4 address in this host's DNS entry, falling
                ' back to its first address of any family.
                gLocalIP = GetIPv4_6(ipHostInfo, AddressFamily.InterNetwork).ToString

            Catch ex As Exception
                MsgBox("Error getting local machine information: " & ex.Message)
            End Try

            Try
                ' Empties or creates the wave_files cache before anything is downloaded into it.
                CheckFilePaths()

                status1.Visible = True

                ' The window title shows host and instance, for example "HomeSeer Speaker - Host:
                ' PC1:Default".
                Me.Text = "HomeSeer Speaker - Host: " & gLocalHostName & ":" & gInstanceName
                UpdateStatus("Idle")

                InitToolTips()

                ThisForm = Me
                gMainForm = Me

                ' With auto connect on, the button stays disabled because TimerConnect will
                ' connect on its own.
                If gAutoConnect Then
                    ButConnect.Enabled = False
                End If

                Me.Left = lMainLeft
                Me.Top = lMainTop
                Me.Width = lMainWidth
                Me.Height = lMainHeight

                Me.Refresh()
            Catch ex As Exception
                MsgBox("Error setting main window settings: " & ex.Message)
            End Try

            Try

                ' gsapi is the shared speech engine behind speaking, listening and the status
                ' calls; the listening menu stays disabled until UpdateStatusLocal sees
                ' "Connected".
                gsapi = New sapi
                StartListeningToolStripMenuItem.Enabled = False
                gsapi.InitTTS()
                gsapi.InitVR()


            Catch ex As Exception
                MsgBox("Error initializing TTS and ASR: " & ex.Message)
            End Try

            Try
                ' An empty device setting adopts the device the engine is already using, so the
                ' device matching and player setup below have a name to work with.
                If gTTSDevice = "" Then
                    gTTSDevice = gsapi.GetCurrentAudioDevice()

                End If
            Catch ex As Exception
                MsgBox("Error getting TTS device name: " & ex.Message)
            End Try

            Try
                ' Voice names are compared after trimming and lowercasing; the first match is
                ' applied, and no match leaves the engine's current voice.
                For Each Token In gsapi.GetVoiceList()
                    If Token.GetDescription(0).Trim.ToLower = gTTSVoice.Trim.ToLower Then
                        gsapi.SetVoice(Token.GetDescription(0))
                        Exit For
                    End If

                Next

            Catch ex As Exception
                MsgBox("Error setting voice name " & gTTSVoice & ": " & ex.Message)
            End Try

            Try

                ' The output device is matched the same way; gTTSDevice also routes the media
                ' players and the wave volume wrapper.
                For Each Token In gsapi.GetDeviceList()

                    If Token.GetDescription(0).Trim.ToLower = gTTSDevice.Trim.ToLower Then
                        gsapi.SetOutput(Token.GetDescription(0))
                        Exit For
                    End If

                Next


            Catch ex As Exception
                MsgBox("Error setting output device " & gTTSDevice & ": " & ex.Message)
            End Try

            Try
                gsapi.SetSpeed(gTTSSpeed)
                gsapi.SetVolume(gTTSVolume)

            Catch ex As Exception
                MsgBox("Error setting voice volume: " & ex.Message)
            End Try

            Try
                ' Players are created before InitAudio so that MuteAudioLocal, called next when
                ' mute was saved, has players to mute.
                InitMediaPlayers()

            Catch ex As Exception
                MsgBox("Error starting media players: " & ex.Message)
            End Try

            Try
                InitAudio()

                If gAudioMute Then
                    MuteAudioLocal()
                End If

            Catch ex As Exception
                MsgBox("Error starting audio: " & ex.Message)
            End Try

            Try
                ' gStartupTimer fires once after 500 ms; TimerConnect fires once after 1000 ms and
                ' connects only when gAutoConnect is set.
                gStartupTimer.Interval = 500
                gStartupTimer.Enabled = True
                TimerConnect.Interval = 1000
                TimerConnect.Enabled = True

                If ConnectImageRed Is Nothing Then
                    ConnectImageRed = GetEmbeddedImage("Speaker.red.gif")
                End If
                PicConnect.Image = ConnectImageRed

                If gNoMediaPlayer Then
                End If
                InitSystemTrayIcon()

                UpdateMuteStatus()


            Catch ex As Exception
                MsgBox("Error setting startup timer or initializing system tray: " & ex.Message)
            End Try

            Try
                'Start Messages Thread
                NotifyThread = New Thread(AddressOf NotifyThreadProc)
                NotifyThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Notification"
                NotifyThread.Start()

            Catch ex As Exception
                MsgBox("Error starting notification process thread: " & ex.Message)
            End Try

            SyncListenMenu()

            If gShowMediaControls Then
                GroupMediaPlayer.Visible = True
            Else
                GroupMediaPlayer.Visible = False
            End If

            If gStartMinimized Then
                Me.WindowState = FormWindowState.Minimized

                Me.Hide()
            End If

            ' With gConnectLocal set, the server is expected on this machine at the loopback
            ' address.
            If gConnectLocal Then
                svr = "127.0.0.1"
            Else
                svr = gServer.Trim
            End If

            Try
                ' Passes this form as the object that receives the server's calls, which is why it
                ' implements IFromSpeaker; the port text goes through Val, so non-numeric text
                ' becomes 0.
                client = ScsServiceClientBuilder.CreateClient(Of ISpeechAPI)(New ScsTcpEndPoint(svr, CInt(Val(gPortNumber))), Me)

            Catch ex As Exception
                MsgBox("Error creating connection setup: " & ex.Message)
            End Try

            ' ConfigChangeTimer ticks every second with an empty handler; gValidConnectionTimer
            ' checks the link every 60000 ms.
            ConfigChangeTimer.Interval = 1000
            ConfigChangeTimer.Enabled = True

            gValidConnectionTimer.Interval = 60000
            gValidConnectionTimer.Enabled = True
        Catch ex As Exception
            MsgBox("Error loading main form: " & ex.Message & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' The device list and the volume wrapper are set up independently; each failure is ignored so
    ''' the other still runs.
    ''' </summary>
    Public Sub InitAudio()

        Try
            gWaveDevices = GetWavDevices()
        Catch ex As Exception
        End Try

        Try
            gWaveFileVolume = Nothing
            ' Clearing first means that, if the start wave cannot be opened, gWaveFileVolume is
            ' left as Nothing rather than as a previous wrapper.
            gWaveFileVolume = New WaveFile(gWorkingDir & "\speaker_start.wav")
            gWaveFileVolume.gDeviceID = GetWaveID(gTTSDevice)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Two separate players share the TTS output device, each with its own saved volume:
    ''' gMediaPlayer serves MEDIAPlay and the media operations, and gWavePlayer serves server wave
    ''' files.
    ''' </summary>
    Public Sub InitMediaPlayers()

        Try
            gMediaPlayer = New clsMP
            gMediaPlayer.Init(gTTSDevice, clsMP.PlayerToUser.MEDIA_PLAYER)
            gMediaPlayer.VolumeSet(gMediaVolume)

        Catch ex As Exception
            MsgBox("Error initializing Windows Media services - is Windows Media Player installed?: " & ex.Message)
        End Try

        Try
            gWavePlayer = New clsMP
            gWavePlayer.Init(gTTSDevice, clsMP.PlayerToUser.WAVE_PLAYER)
            gWavePlayer.VolumeSet(gWaveVolume)
        Catch ex As Exception
            MsgBox("Error initializing Windows Media services - is Windows Media Player installed?: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Drains NotifyQ one item at a time, pausing 2000 ms after each so balloons do not replace one
    ''' another at once. When the queue is empty it Resets the event, checks the count again and
    ''' only then waits. An item enqueued and Set just before the Reset is therefore still seen by
    ''' the recheck.
    ''' </summary>
    Private Sub NotifyThreadProc()
        Dim n As NotifyItem

        Try
            Do
                If NotifyQ.Count > 0 Then
                    n = NotifyQ.Dequeue
                    ShowNotification(n.title, n.message)

                    Thread.Sleep(2000)
                Else
                    MREV_Notify.Reset()
                    If NotifyQ.Count = 0 Then
                        MREV_Notify.WaitOne()
                    End If
                End If
            Loop


        Catch ex As Exception
            MsgBox("The notification thread process has terminated in an error state: " & ex.Message)
        End Try

    End Sub

    Public Delegate Sub UpdateMuteStatusDelegate()

    ''' <summary>
    ''' Mute state can change through server calls on worker threads, so the display update is
    ''' marshalled.
    ''' </summary>
    Private Sub UpdateMuteStatus()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New UpdateMuteStatusDelegate(AddressOf UpdateMuteStatusLocal), Nothing)
            Else
                UpdateMuteStatusLocal()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Images are loaded from resources on first use and cached; red means muted and green means
    ''' active.
    ''' </summary>
    Private Sub UpdateMuteStatusLocal()
        Try
            If gAudioMute Then
                If PicMuteRed Is Nothing Then
                    PicMuteRed = GetEmbeddedImage("Speaker.red.gif")
                    PicMute.Image = PicMuteRed
                Else
                    PicMute.Image = PicMuteRed
                End If
                LblMuteStatus.Text = "Audio Muted"
                ButMute.Text = "UnMute"
            Else

                If PicMuteGreen Is Nothing Then
                    PicMuteGreen = GetEmbeddedImage("Speaker.green.gif")
                    PicMute.Image = PicMuteGreen
                Else
                    PicMute.Image = PicMuteGreen
                End If
                LblMuteStatus.Text = "Audio Active"
                ButMute.Text = "Mute"
            End If
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Builds the tray icon with Exit and Restore menu entries; the icon becomes visible here and
    ''' is hidden again only in TerminateApp.
    ''' </summary>
    Private Sub InitSystemTrayIcon()

        Dim icon As System.Drawing.Icon
        Try


            Me.components = New System.ComponentModel.Container()
            Me.contextMenu1 = New System.Windows.Forms.ContextMenu()
            Me.NotifyMenuExit = New System.Windows.Forms.MenuItem()
            Me.NotifyMenuRestore = New System.Windows.Forms.MenuItem

            Me.contextMenu1.MenuItems.AddRange( _
            New System.Windows.Forms.MenuItem() {Me.NotifyMenuExit, Me.NotifyMenuRestore})

            Me.NotifyMenuExit.Index = 0
            Me.NotifyMenuExit.Text = "E&xit"
            Me.NotifyMenuRestore.Index = 0
            Me.NotifyMenuRestore.Text = "&Restore"

            Me.notifyIcon1 = New NotifyIcon(Me.components)

            icon = GetEmbeddedIcon("Speaker.W95MBX04R.ICO")
            Me.notifyIcon1.Icon = icon
            Me.notifyIcon1.ContextMenu = Me.contextMenu1
            Me.notifyIcon1.Text = "HomeSeer Speaker"
            Me.notifyIcon1.Visible = True


        Catch ex As Exception
            MsgBox("InitSystemTrayIcon error: " & ex.Message)
        End Try


    End Sub

    Private Sub notifyIcon1_DoubleClick(ByVal Sender As Object, ByVal e As EventArgs) Handles notifyIcon1.DoubleClick
        'Show the form when the user double clicks on the notify icon.
        'Set the WindowState to normal if the form is minimized.
        Try
            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
            Me.Refresh()
            Me.Activate()
        Catch ex As Exception
        End Try

    End Sub


    Private Sub NotifyMenuExit_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyMenuExit.Click
        TerminateApp()
    End Sub

    ''' <summary>
    ''' Shows the form again after FrmSpeaker_Resize hid it on minimize.
    ''' </summary>
    Private Sub NotifyMenuRestore_Click(ByVal Sender As Object, ByVal e As EventArgs) Handles NotifyMenuRestore.Click
        MyBase.Show()
        Me.WindowState = FormWindowState.Normal
        Me.Refresh()
        Me.Activate()

    End Sub

    ''' <summary>
    ''' Copies the stream into a new Bitmap so the stream can be closed, because an Image made by
    ''' FromStream needs its stream to stay open. For a wrong resource name,
    ''' GetManifestResourceStream returns Nothing, FromStream throws, and the function returns
    ''' Nothing. Names are namespace-qualified, such as "Speaker.red.gif".
    ''' </summary>
    Public Function GetEmbeddedImage(ByVal strName As String) As System.Drawing.Image
        Dim imgStream As Stream
        Dim assem As System.Reflection.Assembly
        Dim _icon As System.Drawing.Image

        Try
            assem = System.Reflection.Assembly.GetExecutingAssembly
            imgStream = assem.GetManifestResourceStream(strName)
            Using srcImg As Image = Image.FromStream(imgStream)
                _icon = New Bitmap(srcImg)
            End Using
            imgStream.Close()

            Return _icon
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' The cache is emptied at every start, so each file GetFileFromServer needs is downloaded
    ''' again after a restart; the readme is rewritten each time.
    ''' </summary>
    Public Sub CheckFilePaths()

        Try
            If Dir(gWorkingDir & "\wave_files", vbDirectory) = "" Then
                MkDir(gWorkingDir & "\wave_files")
            Else
                For Each sPath As String In My.Computer.FileSystem.GetFiles( _
                    gWorkingDir & "\wave_files")
                    My.Computer.FileSystem.DeleteFile(sPath)
                Next

            End If

            'Add readme file to indicate what these directories are for
            My.Computer.FileSystem.WriteAllText(gWorkingDir & "\wave_files\readme.txt", "This is cache directory for the speaker client. Do not save any files to this directory, they will get deleted!", False, System.Text.Encoding.Default)

        Catch ex As Exception
            WriteLog("Error creating required directories or files: " & ex.Message)
        End Try

    End Sub

    Public Sub InitToolTips()

    End Sub

    ''' <summary>
    ''' Same lookup as GetEmbeddedImage, but builds an Icon; any failure returns Nothing.
    ''' </summary>
    Public Function GetEmbeddedIcon(ByVal strName As String) As System.Drawing.Icon
        Dim imgStream As Stream
        Dim assem As System.Reflection.Assembly
        Dim _icon As System.Drawing.Icon

        Try


            assem = System.Reflection.Assembly.GetExecutingAssembly
            imgStream = assem.GetManifestResourceStream(strName)

            _icon = New Icon(imgStream)

            Return _icon
        Catch ex As Exception

        End Try

        Return Nothing
    End Function


    Public Function GetListOfEmbeddedResources() As Array
        Dim assem As System.Reflection.Assembly

        assem = System.Reflection.Assembly.GetExecutingAssembly

        Return assem.GetManifestResourceNames()


    End Function


    ''' <summary>
    ''' While TimerConnect is counting down to a reconnect, every status change is dropped, which
    ''' keeps "Not Connected" on screen and stops a repeated "Not Connected" from restarting the
    ''' countdown. ConnectLocalProc stops the timer before reporting progress so that its updates
    ''' get through.
    ''' </summary>
    Public Sub UpdateStatus(ByVal txt As String) Implements IFromSpeaker.UpdateStatusLine
        Try

            If TimerConnect.Enabled Then Exit Sub

            If Me.InvokeRequired Then
                Me.Invoke(New UpdateStatusBarDelegate(AddressOf UpdateStatusLocal), New Object() {txt})
            Else
                UpdateStatusLocal(txt)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the exact texts "Connected" and "Not Connected" change state; any other text just
    ''' appears in the status bar. "Not Connected" re-arms TimerConnect for gAutoConnectTimeout
    ''' seconds, so a value of 30 gives 30000 ms.
    ''' </summary>
    Private Sub UpdateStatusLocal(ByVal txt As String)

        Try
            status1.Text = txt
            If txt = "Connected" Then
                If ConnectImageGreen Is Nothing Then
                    ConnectImageGreen = GetEmbeddedImage("Speaker.green.gif")
                End If
                PicConnect.Image = ConnectImageGreen
                LblConnectionStatus.Text = txt
                ButConnect.Enabled = False
                ConnectionStatus = connection_modes.MODE_CONNECTED
                WriteLog("Connected")
                IconNormal()
                StartListeningToolStripMenuItem.Enabled = True
            ElseIf txt = "Not Connected" Then
                LblConnectionStatus.Text = txt
                If ConnectImageRed Is Nothing Then
                    ConnectImageRed = GetEmbeddedImage("Speaker.red.gif")
                End If
                PicConnect.Image = ConnectImageRed
                ButConnect.Enabled = True
                ConnectionStatus = connection_modes.MODE_NOT_CONNECTED
                IconRed()
                'If we become disconnected, we must come back

                TimerConnect.Interval = gAutoConnectTimeout * 1000
                TimerConnect.Enabled = True

                StartListeningToolStripMenuItem.Enabled = False
            End If

        Catch ex As Exception
        End Try

    End Sub

    Public Delegate Sub UpdateStatusBarDelegate(ByVal msg As String)

    Public Delegate Sub UpdateStatusVRDelegate(ByVal txt As String)

    ''' <summary>
    ''' Shows recognition status text coming from other threads; it only sets the status bar and
    ''' changes no state.
    ''' </summary>
    Public Sub UpdateStatusVR(ByVal txt As String)
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New UpdateStatusVRDelegate(AddressOf UpdateStatusVRLocal), New Object() {txt})
            Else
                UpdateStatusVRLocal(txt)
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub UpdateStatusVRLocal(ByVal txt As String)

        status1.Text = txt
    End Sub

    ''' <summary>
    ''' A dropped transport is reported as "Not Connected", which arms the reconnect timer.
    ''' </summary>
    Private Sub client_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles client.Disconnected
        UpdateStatus("Not Connected")

    End Sub

    ''' <summary>
    ''' Connects on a new thread so the window stays responsive while the socket and server calls
    ''' block.
    ''' </summary>
    Private Sub ConnectLocal()
        If ConnectRunning Then Exit Sub
        Dim t As New System.Threading.Thread(AddressOf ConnectLocalProc)
        t.Start()
    End Sub

    Public Delegate Sub ButConnectEnabledDelegate(ByVal bVal As Boolean)
    Private Sub ButConnectEnabledReal(ByVal bVal As Boolean)

        ButConnect.Enabled = bVal
    End Sub

    Public Delegate Sub ConnectDelegate()

    ''' <summary>
    ''' Steps in order: open the socket, store the service proxy in gSpeakHost, require server
    ''' version 10 (anything else ends the program), then register with host name, instance, IP and
    ''' credentials, where an empty reply means accepted. Next, GetTestNumber must return 1971. Each
    ''' failure logs or disconnects and clears ConnectRunning. On success it reports "Connected",
    ''' initializes gsapi and restores the saved listen mode.
    ''' </summary>
    Public Sub ConnectLocalProc()

        If ConnectRunning Then Exit Sub
        ConnectRunning = True

        Try

            ' Stopping the reconnect timer first lets the UpdateStatus calls below through and
            ' keeps a timed attempt from starting during this one.
            TimerConnect.Enabled = False

            UpdateStatus("Connecting to server ...")

            Try
                client.Connect()
                gSpeakHost = client.ServiceProxy

                Dim ver As String = ""
                Dim sError As String
                Dim iRes As Int32

                Try
                    ver = gSpeakHost.version()
                Catch ex As Exception
                    WriteLog("Error attempting to connect to server, please check your connection options:" & vbCrLf & ex.Message)
                    UpdateStatus("Not Connected")
                    ConnectRunning = False
                    Exit Sub
                End Try

                If ver <> 10 Then
                    MsgBox("This application is the incorrect version and needs to be upgraded before it will communicate with the server", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "HomeSeer Speaker communication error")
                    End
                End If

                sError = ""

                ' On loopback the server is given the loopback address; otherwise it gets the IPv4
                ' address found in Form1_Load.
                If svr.ToLower = "localhost" Or svr = "127.0.0.1" Then
                    sError = gSpeakHost.Connect(gLocalHostName, gInstanceName, System.Net.IPAddress.Loopback.ToString, gConnectionUser, gConnectionPassword)
                Else
                    sError = gSpeakHost.Connect(gLocalHostName, gInstanceName, gLocalIP, gConnectionUser, gConnectionPassword)
                End If

                If sError <> "" Then
                    WriteLog("Error, Unable to connect: " & sError)
                    DisconnectNow()
                    ConnectRunning = False
                    Exit Sub
                End If

                iRes = 0

                Try
                    iRes = gSpeakHost.GetTestNumber()
                Catch ex As Exception
                    iRes = 0
                End Try

                ' A wrong test number, or a failed call (which is turned into 0), disconnects
                ' without any message.
                If iRes <> 1971 Then
                    'the server is giving error - for now don't warn
                    DisconnectNow()
                    ConnectRunning = False
                    Exit Sub
                End If

            Catch ex As Exception
                WriteLog("Error attempting to connect to server, please check your connection options:" & vbCrLf & ex.Message)
                UpdateStatus("Not Connected")
                ConnectRunning = False
                Exit Sub
            End Try

            UpdateStatus("Connected")

            ' The speech engine is initialized only after the server has accepted the connection.
            gsapi.Init()

            'Set initial Listen mode to what it was when closed
            gsapi.SetListenMode(gLastListeningMode)
            ConnectRunning = False

        Catch ex As Exception
            ThisForm.WriteLog("Connection general error, " & ex.Message)
            ConnectRunning = False
        End Try

    End Sub
    ''' <summary>
    ''' Reports "Not Connected" before closing the client. The second report is dropped by
    ''' UpdateStatus, because the first one has already started TimerConnect.
    ''' </summary>
    Private Sub DisconnectNow()

        Try
            UpdateStatus("Not Connected")
            If client IsNot Nothing Then
                client.Disconnect()
            End If
        Catch ex As Exception
        End Try

        UpdateStatus("Not Connected")

    End Sub


    ''' <summary>
    ''' Called by the server; afterwards the reconnect timer tries again if gAutoConnect is set. No
    ''' return value is assigned, so the caller receives False.
    ''' </summary>
    Public Function Disconnect() As Boolean Implements IFromSpeaker.Disconnect
        Try
            WriteLog("Server forced a disconnect")

            DisconnectNow()
        Catch ex As Exception
        End Try
    End Function

    Public Delegate Sub MuteAudioDelegate()

    Public Sub MuteAudio() Implements IFromSpeaker.MuteAudio
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New MuteAudioDelegate(AddressOf MuteAudioLocal), Nothing)
            Else
                MuteAudioLocal()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Muting also stops any speech in progress; unmuting does not restart it.
    ''' </summary>
    Public Sub MuteAudioLocal()
        Try
            gAudioMute = True
            If gMediaPlayer Is Nothing Then
            Else
                gMediaPlayer.mute = True
            End If
            If gWavePlayer Is Nothing Then
            Else
                gWavePlayer.mute = True
            End If

            gsapi.StopSpeaking()

            UpdateMuteStatus()
        Catch ex As Exception
        End Try
    End Sub

    Public Delegate Sub UnMuteAudioDelegate()

    Public Sub UnMuteAudio() Implements IFromSpeaker.UnMuteAudio
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New UnMuteAudioDelegate(AddressOf UnMuteAudioLocal), Nothing)
            Else
                UnMuteAudioLocal()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub UnMuteAudioLocal()
        Try
            gAudioMute = False
            If gMediaPlayer Is Nothing Then
            Else
                gMediaPlayer.mute = False
            End If
            If gWavePlayer Is Nothing Then
            Else
                gWavePlayer.mute = False
            End If

            UpdateMuteStatus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the shared flag directly, with no marshalling.
    ''' </summary>
    Function GetMuteStatus() As Boolean Implements IFromSpeaker.GetMuteStatus
        GetMuteStatus = gAudioMute
    End Function

    Public Delegate Function GetVolumeDelegate() As Integer

    Public Function GetVolume() As Integer Implements IFromSpeaker.GetVolume
        Try
            If Me.InvokeRequired Then
                GetVolume = Me.Invoke(New GetVolumeDelegate(AddressOf GetVolumeLocal), Nothing)
            Else
                GetVolume = GetVolumeLocal()
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Converts the wave device volume back to the 0..100 scale by dividing by 655 and rounding, so
    ''' 32750 gives 50. It reads only when gWavePlayer exists; otherwise, or on error, it returns 0.
    ''' </summary>
    Public Function GetVolumeLocal() As Integer
        If gWavePlayer Is Nothing Then
        Else
            Try
                GetVolumeLocal = gWaveFileVolume.Volume
                GetVolumeLocal = CInt(Math.Round(GetVolumeLocal / 655, 0))
            Catch ex As Exception
                WriteLog("Error initializing wave device: " & ex.Message)
            End Try
        End If
    End Function

    Public Delegate Sub SetVolumeDelegate(ByVal vol As Integer)

    Public Sub SetVolume(ByVal vol As Integer) Implements IFromSpeaker.SetVolume
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SetVolumeDelegate(AddressOf SetVolumeLocal), New Object() {vol})
            Else
                SetVolumeLocal(vol)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only 0..100, logging and ignoring anything else. The value is scaled by 655, so 100
    ''' becomes 65500 and 50 becomes 32750.
    ''' </summary>
    Private Sub SetVolumeLocal(ByVal vol As Integer)
        Dim L As Integer

        Try
            If vol < 0 Or vol > 100 Then
                WriteLog("Bad volume parameter of " & vol.ToString & " passed to this speaker app instance.")
                Exit Sub
            End If

            L = CInt(Math.Round(CDec(vol * 655), 0))

            gWaveFileVolume.Volume = L

        Catch ex As Exception
            WriteLog("Error setting volume to " & vol.ToString & ", " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns bit flags: &amp;H4 when the speech engine exists and &amp;H8 when it is speaking.
    ''' Speaking gives 12, idle gives 4, and no engine gives 0.
    ''' </summary>
    Public Function GetPauseStatus() As Short Implements IFromSpeaker.GetPauseStatus
        GetPauseStatus = 0
        Try
            If Not gsapi Is Nothing Then
                GetPauseStatus = GetPauseStatus Or &H4
                If gsapi.IsSpeaking Then
                    GetPauseStatus = GetPauseStatus Or &H8
                Else
                    GetPauseStatus = GetPauseStatus And Not &H8S
                End If
            Else
                GetPauseStatus = GetPauseStatus And Not &H4S
            End If
        Catch ex As Exception
            WriteLog("Error in GetPauseStatus: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Pauses the media player unconditionally, and the speech only if it is speaking; the wave
    ''' player is left alone.
    ''' </summary>
    Public Sub PauseAudio() Implements IFromSpeaker.PauseAudio
        Try
            If gMediaPlayer Is Nothing Then
            Else
                gMediaPlayer.PlayPause()
            End If

            If Not gsapi Is Nothing Then
                If gsapi.IsSpeaking Then
                    gsapi.Pause()
                End If
            End If
        Catch ex As Exception
            WriteLog("Error in PauseAudio: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Resumes the media player and the speech engine without checking their state.
    ''' </summary>
    Public Sub UnPauseAudio() Implements IFromSpeaker.UnPauseAudio
        Try
            If gMediaPlayer Is Nothing Then
            Else
                gMediaPlayer.PlayUnPause()
            End If

            If Not gsapi Is Nothing Then
                gsapi.UnPause()
            End If
        Catch ex As Exception
            WriteLog("Error in UnPauseAudio: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The balloon is queued for the notification thread and the event is Set after the enqueue;
    ''' the message is logged whether or not a balloon is shown. No result is assigned, so callers
    ''' get 0.
    ''' </summary>
    Public Function SendMessage(ByVal message As String, ByVal ShowBalloon As Boolean) As Int32 Implements IFromSpeaker.SendMessage
        Try
            If ShowBalloon Then
                Dim n As NotifyItem = New NotifyItem
                n.title = "HomeSeer Message"
                n.message = message

                NotifyQ.Enqueue(n)

                MREV_Notify.Set()
            End If

            WriteLog("Message: " & message)
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns the local cache path for a server file, downloading only when no local copy exists,
    ''' the server copy is newer, or the local copy is empty. The content arrives as a string and is
    ''' written as code page 1252 bytes. A failed fetch returns an empty string.
    ''' </summary>
    Private Function GetFileFromServer(ByVal fname As String, ByVal fsize As Integer) As String
        Dim sChunk As String = ""
        Dim iPos As Integer
        Dim fname_full As String = ""
        Dim fnum As Integer = FreeFile()
        Dim bDownload As Boolean = False
        Dim startpos As Integer
        Dim endpos As Integer
        Dim sb = New StringBuilder()

        Try


            ' A name with a drive or UNC part is cut after its last backslash, so
            ' "X:\media\chime.wav" is cached as wave_files\chime.wav; other names go through
            ' Path.GetFileName.
            If InStr(fname, ":\") <> 0 Or InStr(fname, "\\") <> 0 Then

                iPos = InStrRev(fname, "\")
                fname_full = gWorkingDir & "\wave_files\" & Mid(fname, iPos + 1)
            Else
                fname_full = gWorkingDir & "\wave_files\" & Path.GetFileName(fname)
            End If

            If Dir(fname_full, vbNormal) <> "" Then
                'file is there, is it current or old
                Dim dtD1 As Date = Microsoft.VisualBasic.FileSystem.FileDateTime(fname_full)
                ' GetFileDate is asked only when a local copy exists; a strictly newer server date
                ' forces a download.
                Dim dtD2 As Date = gSpeakHost.GetFileDate(fname)
                If dtD2 > dtD1 Then
                    'file is newer
                    bDownload = True
                End If


                If My.Computer.FileSystem.GetFileInfo(fname_full).Length = 0 Then
                    bDownload = True
                End If

            Else
                'nothing here, download it
                bDownload = True
            End If

            If bDownload Then
                ' With fsize 250000, the requests are (1,100000), then (100001,100000), then the
                ' remaining (200001,50000). startpos is 1-based and the third argument is the
                ' piece length. A failure in the last piece has no inner Try, so it falls to the
                ' outer Catch and returns "".
                If fsize > CHANNEL_BUFFER_SIZE Then
                    'large chunk, get this in pieces
                    startpos = 1
                    endpos = fsize
                    Do
                        If endpos > CHANNEL_BUFFER_SIZE Then
                            Try
                                sb.Append(gSpeakHost.GetFilePart(fname, startpos, CHANNEL_BUFFER_SIZE))
                            Catch ex As Exception
                                WriteLog("Error getting wave from host: " & ex.Message)

                                Return ""
                            End Try

                            startpos += CHANNEL_BUFFER_SIZE
                            endpos -= CHANNEL_BUFFER_SIZE

                        Else
                            If endpos > 0 Then
                                sb.Append(gSpeakHost.GetFilePart(fname, startpos, endpos))
                            End If
                            endpos = 0

                        End If

                        If endpos = 0 Then Exit Do
                    Loop

                    sChunk = sb.ToString

                Else
                    'send smaller chunks directly
                    Try
                        sChunk = gSpeakHost.GetFilePart(fname, 1, fsize)

                    Catch ex As Exception
                        WriteLog("Error playing wave file: " & ex.Message)
                        Return ""

                    End Try
                End If


                'Put sChunk into wave file
                Try
                    ' If the write fails, the same data goes to a name with "1" appended, so
                    ' chime.wav becomes chime1.wav, and that path is returned. If this also fails,
                    ' the error is logged and the path is still returned.
                    System.IO.File.WriteAllBytes(fname_full, System.Text.Encoding.GetEncoding(1252).GetBytes(sChunk))

                Catch ex As Exception
                    Try
                        fname_full = Path.Combine(Path.GetDirectoryName(fname_full), Path.GetFileNameWithoutExtension(fname_full) & "1" & Path.GetExtension(fname_full))
                        System.IO.File.WriteAllBytes(fname_full, System.Text.Encoding.GetEncoding(1252).GetBytes(sChunk))

                    Catch ex2 As Exception
                        ThisForm.WriteLog("Error playing wave file: " & ex2.Message)
                    End Try

                End Try
            End If

            Return fname_full

        Catch ex As Exception
            ThisForm.WriteLog("Get File Error: " & ex.Message)

            Return ""

        End Try

    End Function

    Public Delegate Sub PlayWaveDelegate(ByVal fname As String, ByVal fsize As Integer)

    ''' <summary>
    ''' Marshals to the UI thread and blocks the caller until the wave has been fetched and started.
    ''' </summary>
    Public Sub PlayWaveFile(ByVal fname As String, ByVal fsize As Integer) Implements IFromSpeaker.PlayWaveFile
        If Me.InvokeRequired Then
            Me.Invoke(New PlayWaveDelegate(AddressOf PlayWaveLocal), New Object() {fname, fsize})
        Else
            PlayWaveLocal(fname, fsize)
        End If

    End Sub

    ''' <summary>
    ''' Muted waves are not fetched, and the server is told at once with WaveDone. Otherwise
    ''' playback starts and gWavePlayerTimer polls every 200 ms until the player stops. If playback
    ''' fails to start, WaveDone is reported immediately.
    ''' </summary>
    Private Sub PlayWaveLocal(ByVal fname As String, ByVal fsize As Integer)
        Dim fnewname As String = ""

        If gAudioMute Then
            gSpeakHost.WaveDone(gLocalHostName, gInstanceName)
            WriteLog("Wave file (muted): " & fname)

        Else
            fnewname = GetFileFromServer(fname, fsize)
            WriteLog("Wave file: " & fnewname)

            Try

                gWavePlayer.FilenameSet(fnewname)
                gWavePlayer.Play()

                gWavePlayerTimer.Interval = 200
                gWavePlayerTimer.Enabled = True

            Catch ex As Exception
                gSpeakHost.WaveDone(gLocalHostName, gInstanceName)
            End Try
        End If
    End Sub

    Public Delegate Sub SpeakDelegate(ByVal message As String, ByVal wait As Boolean)

    Public Delegate Sub SpeakTextDelegate(ByVal txt As String, ByVal wait As Boolean)

    ''' <summary>
    ''' Runs on the UI thread through Invoke, so the remote caller blocks until speaking has been
    ''' started.
    ''' </summary>
    Public Sub SpeakText(ByVal message As String, ByVal wait As Boolean) Implements IFromSpeaker.SpeakText
        If Me.InvokeRequired Then
            Me.Invoke(New SpeakTextDelegate(AddressOf SpeakTextLocal), New Object() {message, False})
        Else
            SpeakTextLocal(message, False)
        End If

    End Sub

    ''' <summary>
    ''' The balloon is queued even when muted. When muted nothing is spoken, but TmrCheckSpeaking
    ''' still starts, and its first tick after 200 ms reports SpeakDone to the server.
    ''' </summary>
    Public Sub SpeakTextLocal(ByVal message As String, ByVal wait As Boolean)
        'speaking takes over the thread this runs on (even though it should go on a seperate thread)
        '(the screen hangs)

        Try
            If gSpeakBalloon Then
                Dim n As NotifyItem = New NotifyItem
                n.title = "HomeSeer Speaks"
                n.message = message

                NotifyQ.Enqueue(n)

                MREV_Notify.Set()
            End If
            If gAudioMute Then
                WriteLog("Speak (muted): " & message)
            Else
                WriteLog("Speak: " & message)
                gsapi.Speak(message, False)
            End If

            TmrCheckSpeaking.Interval = 200
            TmrCheckSpeaking.Enabled = True

        Catch ex As Exception
            WriteLog("Error in SpeakText: " & ex.Message)
        End Try
    End Sub

    Public Delegate Function MEDIAPlayDelegate(ByVal filename As String, ByVal fsize As Integer) As Integer

    ''' <summary>
    ''' The Invoke result is discarded, so the function returns 0.
    ''' </summary>
    Public Function MEDIAPlay(ByVal filename As String, ByVal fsize As Integer) As Integer Implements IFromSpeaker.MEDIAPlay
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New MEDIAPlayDelegate(AddressOf MEDIAPlayLocal), New Object() {filename, fsize})
            Else
                MEDIAPlayLocal(filename, fsize)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Fetches the file into the cache and plays it on gMediaPlayer; MediaFilename keeps the
    ''' server-side name for MEDIAOP_GETFILENAME.
    ''' </summary>
    Public Function MEDIAPlayLocal(ByVal filename As String, ByVal fsize As Integer) As Integer
        Dim sChunk As String = ""
        Dim shortfilename As String = ""

        Try

            MediaFilename = filename

            sChunk = GetFileFromServer(filename, fsize)


            ' Used only for the log line: the text after the last backslash of the local path.
            Dim i1 As Integer = InStrRev(sChunk, "\")
            shortfilename = Mid(sChunk, i1 + 1)

            WriteLog("Playing media file: " & shortfilename)
            gMediaPlayer.FilenameSet(sChunk)
            gMediaPlayer.Play()

        Catch ex As Exception
        End Try

    End Function

    Public Delegate Function MediaFunctionDelegate(ByVal operation As media_operation_values, ByVal p As String) As String

    Public Function MEDIAFunction(ByVal operation As media_operation_values, ByVal p As String) As String Implements IFromSpeaker.MEDIAFunction
        Try
            If Me.InvokeRequired Then
                Return Me.Invoke(New MediaFunctionDelegate(AddressOf MEDIAFunctionLocal), New Object() {operation, p})
            Else
                Return MEDIAFunctionLocal(operation, p)
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs one media operation. Results come back as strings through implicit conversion, so
    ''' MEDIAOP_ISPLAYING yields "True" or "False". Operations that change state return an empty
    ''' string, as does any operation that throws, such as MEDIAOP_SETVOLUME with non-numeric p.
    ''' </summary>
    Public Function MEDIAFunctionLocal(ByVal operation As media_operation_values, ByVal p As String) As String
        Dim ret As String = ""

        Try
            Select Case operation
                Case Is = media_operation_values.MEDIAOP_GETVOLUME
                    ret = gMediaPlayer.VolumeGet()
                Case Is = media_operation_values.MEDIAOP_ISPLAYING
                    ret = gMediaPlayer.IsPlaying()
                Case Is = media_operation_values.MEDIAOP_MUTE
                    gMediaPlayer.mute = True
                Case Is = media_operation_values.MEDIAOP_PAUSE
                    gMediaPlayer.PlayPause()
                Case Is = media_operation_values.MEDIAOP_PAUSE_TOGGLE
                    gMediaPlayer.PlayUnPause()
                Case Is = media_operation_values.MEDIAOP_SETVOLUME
                    gMediaPlayer.VolumeSet(Convert.ToInt32(p))
                Case Is = media_operation_values.MEDIAOP_STOP
                    gMediaPlayer.PlayStop()
                Case Is = media_operation_values.MEDIAOP_GETFILENAME
                    ret = MediaFilename
                Case Is = media_operation_values.MEDIAOP_SETFILENAME
                    MediaFilename = p
                Case media_operation_values.MEDIAOP_UNMUTE
                    gMediaPlayer.mute = False

            End Select
        Catch ex As Exception
            WriteLog("Error in MediaFunction: " & ex.Message)
        End Try

        Return ret
    End Function

    Public Delegate Function SetVoiceDelegate(ByVal voice As String) As Short

    ''' <summary>
    ''' If the marshalled call throws, Nothing is returned, which converts to 0.
    ''' </summary>
    Public Function SetVoice(ByVal voice As String) As Short Implements IFromSpeaker.SetVoice
        Try
            If Me.InvokeRequired Then
                Return Me.Invoke(New SetVoiceDelegate(AddressOf SetVoiceLocal), New Object() {voice})
            Else
                Return SetVoiceLocal(voice)
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when a voice whose description matches case-insensitively was applied, and 0
    ''' otherwise, including when voice is Nothing and ToUpper throws.
    ''' </summary>
    Public Function SetVoiceLocal(ByVal voice As String) As Short

        Try

            SetVoiceLocal = 0

            For Each Token In gsapi.GetVoiceList()
                If UCase(Token.GetDescription(0)) = voice.ToUpper Then
                    gsapi.SetVoice(Token.GetDescription(0))
                    SetVoiceLocal = 1
                    Exit For
                End If
            Next

        Catch ex As Exception
            WriteLog("Error in SetVoice, " & ex.Message)
        End Try

    End Function

    Public Delegate Function SetSpeakingSpeedDelegate(ByVal speed As Integer) As Integer

    Public Function SetSpeakingSpeed(ByVal speed As Integer) As Integer Implements IFromSpeaker.SetSpeakingSpeed
        Try
            If Me.InvokeRequired Then
                Return Me.Invoke(New SetSpeakingSpeedDelegate(AddressOf SetSpeakingSpeedLocal), New Object() {speed})
            Else
                Return SetSpeakingSpeedLocal(speed)
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Applies the new speed and returns the previous one; on error it logs and returns 0.
    ''' </summary>
    Public Function SetSpeakingSpeedLocal(ByVal speed As Integer) As Integer
        Dim old_speed As Integer

        Try
            old_speed = gsapi.GetSpeed()
            gsapi.SetSpeed(speed)

            Return old_speed
        Catch ex As Exception
            WriteLog("Error in SetSpeakingSpeed, " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' On Error Resume Next turns any failure, such as a missing engine, into a Nothing result.
    ''' </summary>
    Public Function GetVoiceName() As String Implements IFromSpeaker.GetVoiceName
        On Error Resume Next

        GetVoiceName = gsapi.GetVoiceName()

    End Function

    ''' <summary>
    ''' Renders text to a wave file using the separate SpeakToFile objects. The speak call is
    ''' asynchronous and parses the text as XML, so the loop waits in one-second slices until the
    ''' engine finishes before the file is closed. The file is also closed on error.
    ''' </summary>
    Public Sub SpeakToFile(txt As String, fname As String, Optional voice As String = "") Implements IFromSpeaker.SpeakToFile
        Try

            If Not spTemp.TTSInitialized Then
                spTemp.InitTTS()
            End If

            For Each Token In spTemp.GetVoiceList
                If UCase(Token.GetDescription(0)) = voice.ToUpper Then
                    spTemp.SetVoice(Token.GetDescription(0))
                    WriteLog("Voice was set to " & Token.GetDescription(0))
                    Exit For

                End If
            Next
            spFile.Open(fname, SpeechStreamFileMode.SSFMCreateForWrite, False)

            WriteLog("File " & fname & " was opened for audio streaming.")

            spVoice.AudioOutputStream = spFile
            'say something
            WriteLog("The audio output has been directed to the file stream.")

            spVoice.Speak(txt, SpeechVoiceSpeakFlags.SVSFlagsAsync Or SpeechVoiceSpeakFlags.SVSFIsXML)
            WriteLog("Speaking: " & txt & " to file: " & fname)

            'insure that all audio data has been sent to SAPI
            Do
                If spVoice.WaitUntilDone(1000) = True Then
                    Exit Do
                End If

            Loop
            'close the file
            spFile.Close()
            WriteLog("The file has been closed.")

        Catch ex As Exception
            Try
                spFile.Close()
            Catch
            End Try
            WriteLog("Error speaking to file: " & ex.Message)
        End Try

    End Sub

    Public Delegate Function IsBusyDelegate() As Boolean

    Public Function IsBusy() As Boolean Implements IFromSpeaker.IsBusy
        Try

            If Me.InvokeRequired Then
                Return Me.Invoke(New IsBusyDelegate(AddressOf IsBusyLocal), Nothing)
            Else
                Return IsBusyLocal()
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Busy means the wave player is playing or the engine is speaking; media player playback does
    ''' not count. Any exception yields False.
    ''' </summary>
    Public Function IsBusyLocal() As Boolean


        Try

            If gWavePlayer.IsPlaying Then
                Return True
            End If

            If gsapi.IsSpeaking Then
                Return True
            End If

            Return False

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Always Invokes, even on the UI thread, where Invoke simply runs the call directly.
    ''' </summary>
    Public Sub VRChanged() Implements IFromSpeaker.VRChanged
        Try
            Me.Invoke(New VRChangedDelegate(AddressOf VRChangedLocal), Nothing)
        Catch ex As Exception
        End Try


    End Sub

    Public Delegate Sub VRChangedDelegate()

    ''' <summary>
    ''' Only raises ConfigChangePending; ConfigChangeTimer_Tick in this class does not read it.
    ''' </summary>
    Private Sub VRChangedLocal()
        Try
            ConfigChangePending = True
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MenuEditOptions_Click(sender As System.Object, e As System.EventArgs) Handles OptionsToolStripMenuItem.Click
        Dim optionsForm As New FrmOptions
        optionsForm.ShowDialog()

    End Sub

    Private Sub MenuFileExit_Click(sender As System.Object, e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Geometry is saved only when the height exceeds 100, so the small size of a collapsed or
    ''' minimized window is not stored. The tray icon is hidden and disposed before End, which stops
    ''' the process, including the notification thread.
    ''' </summary>
    Private Sub TerminateApp()
        If Me.Height > 100 Then
            lMainLeft = Me.Left
            lMainTop = Me.Top
            lMainWidth = Me.Width
            lMainHeight = Me.Height

            SaveSettings()
        End If

        Try
            Me.notifyIcon1.Visible = False
            notifyIcon1.Dispose()
        Catch ex As Exception
        End Try

        End
    End Sub

    Private Sub MenuHelpAbout_Click(sender As System.Object, e As System.EventArgs) Handles AboutToolStripMenuItem.Click
        Dim aboutForm As New FrmAbout
        aboutForm.ShowDialog()

    End Sub


    Private Sub ButConnect_Click(sender As System.Object, e As System.EventArgs) Handles ButConnect.Click
        Connect()
    End Sub

    Public Sub Connect()
        ConnectLocal()
    End Sub

    ''' <summary>
    ''' Shows an exit notice, waits 2000 ms on the UI thread, saves geometry with the same height
    ''' rule as TerminateApp, and drops the server proxy.
    ''' </summary>
    Private Sub closeall()

        Dim svr As String = ""

        TxtSpeak.Text = ""
        TxtSpeak.Text = "Speaker is now exiting..."
        System.Threading.Thread.Sleep(2000)
        If Me.Height > 100 Then
            lMainLeft = Me.Left
            lMainTop = Me.Top
            lMainWidth = Me.Width
            lMainHeight = Me.Height

            SaveSettings()
        End If


        If gConnectLocal Then
            svr = "localhost"
        Else
            svr = gSvrIpaddress
        End If

        gSpeakHost = Nothing

    End Sub

    Private Sub FrmSpeaker_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        closeall()


    End Sub
    Public Delegate Sub SyncListenMenuDelegate()

    Public Sub SyncListenMenu()
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New SyncListenMenuDelegate(AddressOf SyncListenMenuLocal))
            Else
                SyncListenMenuLocal()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors gIsListening in the menu check mark, button text, image and label; the toggles read
    ''' this check mark to decide which way to switch.
    ''' </summary>
    Public Sub SyncListenMenuLocal()
        Try
            If gIsListening Then
                StartListeningToolStripMenuItem.Checked = True
                Listen.Text = "Stop Listening"
                If ListenImageGreen Is Nothing Then
                    ListenImageGreen = GetEmbeddedImage("Speaker.green.gif")
                End If
                PicListen.Image = ListenImageGreen
                LblListen.Text = "Listening"
            Else
                StartListeningToolStripMenuItem.Checked = False
                Listen.Text = "Start Listening"
                If ListenImageRed Is Nothing Then
                    ListenImageRed = GetEmbeddedImage("Speaker.red.gif")
                End If
                PicListen.Image = ListenImageRed
                LblListen.Text = "Not Listening"
            End If

        Catch ex As Exception
        End Try

    End Sub

    Function GetListenStatus() As Boolean Implements IFromSpeaker.GetListenStatus
        GetListenStatus = gIsListening

    End Function

    Public Delegate Function StartListenDelegate() As Object

    ''' <summary>
    ''' Restores whatever mode the engine last recorded in LastListenMode.
    ''' </summary>
    Public Sub StartListen() Implements IFromSpeaker.StartListen

        Try

            Me.Invoke(New StartListenDelegate(AddressOf StartListenLocal))


        Catch ex As Exception

        End Try

    End Sub

    Public Function StartListenLocal() As Object

        gsapi.SetListenMode(gsapi.LastListenMode)

        Return Nothing

    End Function
    Public Delegate Sub StopListenDelegate()

    ''' <summary>
    ''' Off the UI thread it sets MODE_NOT_LISTENING through StopListenLocal; on the UI thread it
    ''' calls gsapi.StopListening directly.
    ''' </summary>
    Public Sub StopListen() Implements IFromSpeaker.StopListen

        If Me.InvokeRequired Then


            Me.Invoke(New StopListenDelegate(AddressOf StopListenLocal))

        Else

            gsapi.StopListening()

        End If

    End Sub

    Private Sub StopListenLocal()



        Try
            gsapi.SetListenMode(sapi.listen_modes.MODE_NOT_LISTENING)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Toggles on the menu item's check mark; unlike Listen_Click, it neither records
    ''' gLastListeningMode nor deletes the grammar file.
    ''' </summary>
    Private Sub StartListening_Click_1(sender As System.Object, e As System.EventArgs) Handles StartListeningToolStripMenuItem.Click
        Try

            If gVREnabled = False Then
                MsgBox("Voice recognition is disabled, please enable in the options")
                Exit Sub
            End If

            If StartListeningToolStripMenuItem.Checked Then
                gsapi.SetListenMode(sapi.listen_modes.MODE_NOT_LISTENING)
            Else
                gsapi.SetListenMode(sapi.listen_modes.MODE_ATTENTION)
            End If

            SaveSettings()

        Catch ex As Exception
            WriteLog("Error changing listening status, " & ex.Message)
        End Try
    End Sub

    Public Delegate Sub WriteLogDelegate(ByVal msg As String)

    ''' <summary>
    ''' Always Invokes onto the UI thread, which also works when already there; callers on worker
    ''' threads block until the line is added.
    ''' </summary>
    Public Sub WriteLog(ByVal txt As String) Implements IFromSpeaker.WriteLog

        Me.Invoke(New WriteLogDelegate(AddressOf WriteLogLocal), New Object() {txt})

    End Sub


    ''' <summary>
    ''' Each line gets a timestamp prefix. Once the box holds more than 32000 characters it is
    ''' cleared before the new line is added. The caret then moves to the end and scrolls into view.
    ''' </summary>
    Private Sub WriteLogLocal(ByVal txt As String)
        Dim i As Integer

        Try
            txt = Now & ":" & txt

            i = TxtSpeak.Text.Length
            If i > 32000 Then
                TxtSpeak.Text = ""
            End If

            TxtSpeak.Text = TxtSpeak.Text & vbCrLf & txt
            TxtSpeak.SelectionLength = 0
            If Len(Me.TxtSpeak.Text) > 0 Then
                TxtSpeak.SelectionStart = Len(Me.TxtSpeak.Text) - 1
            End If
            If TxtSpeak.SelectionStart < 0 Then
                TxtSpeak.SelectionStart = 0
            End If

            TxtSpeak.ScrollToCaret()

        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Toggles the shared flag and both players; unlike MuteAudioLocal, it does not stop speech in
    ''' progress.
    ''' </summary>
    Private Sub ButMute_Click(sender As System.Object, e As System.EventArgs) Handles ButMute.Click

        'Display mute status and allow toggling of mute

        Try
            gAudioMute = Not gAudioMute


            gMediaPlayer.mute = gAudioMute
            gWavePlayer.mute = gAudioMute

            UpdateMuteStatus()

        Catch ex As Exception
            WriteLog("Error changing mute status, " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The menu check mark kept by SyncListenMenu decides the direction. gLastListeningMode records
    ''' the choice so ConnectLocalProc restores it after the next connect, and SaveSettings persists
    ''' it. gFatalProblem is cleared before switching.
    ''' </summary>
    Private Sub Listen_Click(sender As System.Object, e As System.EventArgs) Handles Listen.Click

        Try

            If gVREnabled = False Then
                MsgBox("Voice recognition is disabled, please enable in the options")
                Exit Sub
            End If

            gFatalProblem = False

            'Delete the final compiled grammar file when attempting to de-activate it so that it will be re-created on startup 
            Dim grammarFnameFull As String = gWorkingDir & "\Grammar\Grammar_" & gLocalHostName.Trim & "#" & gInstanceName.Trim & "_Final.xml"
            ' The file name joins host and instance, for example Grammar_PC1#Default_Final.xml
            ' under Grammar; a failed delete is ignored.
            If (File.Exists(grammarFnameFull)) Then
                Try
                    File.Delete(grammarFnameFull)
                Catch
                End Try
            End If

            If StartListeningToolStripMenuItem.Checked Then
                gsapi.SetListenMode(sapi.listen_modes.MODE_NOT_LISTENING)
                gLastListeningMode = sapi.listen_modes.MODE_NOT_LISTENING 'stop listening executed from UI
            Else
                gsapi.SetListenMode(sapi.listen_modes.MODE_ATTENTION)
                gLastListeningMode = sapi.listen_modes.MODE_ATTENTION  'start listening executed from UI
            End If
            SyncListenMenu()

            SaveSettings()

        Catch ex As Exception
            WriteLog("Error changing listening status: " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Minimizing hides the form so it lives only in the tray; double-clicking the tray icon or
    ''' choosing Restore shows it again.
    ''' </summary>
    Private Sub FrmSpeaker_Resize(sender As System.Object, e As System.EventArgs) Handles MyBase.Resize

        Select Case Me.WindowState
            Case FormWindowState.Normal
            Case FormWindowState.Maximized
            Case FormWindowState.Minimized
                Me.Visible = False
        End Select

    End Sub

    Public Sub StopSpeaking() Implements IFromSpeaker.StopSpeaking
        Try
            If gsapi Is Nothing Then
            Else
                gsapi.StopSpeaking()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Passes the mode straight to the engine; no result is assigned, so callers get 0.
    ''' </summary>
    Public Function SetListenMode(ByVal mode As Integer) As Integer Implements IFromSpeaker.SetListenMode

        Try
            If gsapi Is Nothing Then
            Else
                gsapi.SetListenMode(mode)
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when there is no engine or the read throws.
    ''' </summary>
    Public Function GetListenMode() As Integer Implements IFromSpeaker.GetListenMode

        Try
            If gsapi Is Nothing Then
            Else
                Return gsapi.ListenMode
            End If

        Catch ex As Exception
        End Try
    End Function

    Private Sub ExitToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        TerminateApp()
    End Sub

    Public Delegate Sub SetVRStateDelegate(ByVal state As String)

    ''' <summary>
    ''' The delegate is bound straight to gsapi's method, so no Local wrapper is needed.
    ''' </summary>
    Public Sub SetVRState(ByVal state As String) Implements IFromSpeaker.SetVRState
        Try
            If Me.InvokeRequired Then
                Dim d As New SetVRStateDelegate(AddressOf gsapi.SetVRState)
                Me.Invoke(d, New Object() {state})
            Else
                gsapi.SetVRState(state)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Delegate Sub SetSpeakerDelegate(ByVal speaker_name As String)

    Public Sub SetSpeaker(ByVal speaker_name As String) Implements IFromSpeaker.SetSpeaker
        Try

            If Me.InvokeRequired Then
                Me.Invoke(New SetSpeakerDelegate(AddressOf gsapi.SetSpeaker), New Object() {speaker_name})

            Else
                gsapi.SetSpeaker(speaker_name)

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Tells the server the wave has finished, using the same host and instance identity as the
    ''' other callbacks.
    ''' </summary>
    Public Sub AudioPlayDone() Implements IFromSpeaker.AudioPlayDone 'for remote spk only
        Try
            WriteLog("Play Finished")
            gSpeakHost.WaveDone(gLocalHostName, gInstanceName)

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Connects on the calling thread rather than a new one. The result is True once the proxy is
    ''' set, which happens right after the socket connects and before the version and login checks.
    ''' </summary>
    Public Function Init(ByVal instance As String) As Boolean Implements IFromSpeaker.Init
        ' Connects to the server as the given instance.
        gInstanceName = instance
        ConnectLocalProc()
        Return gSpeakHost IsNot Nothing
    End Function

    Public Function Recognize(ByVal phrase As String, ByVal instance As String) As Object Implements IFromSpeaker.Recognize
        ' Passes a phrase heard here to the server, as this host and the given instance.
        Return gSpeakHost.RecognizeRaw(phrase, gLocalHostName, instance)
    End Function

    ''' <summary>
    ''' Starts with the first address as a fallback and replaces it with the first address of the
    ''' requested family; an empty address list throws.
    ''' </summary>
    Private Function GetIPv4_6(ByVal ipHostInfo As IPHostEntry, AddrFamily As AddressFamily) As IPAddress
        GetIPv4_6 = ipHostInfo.AddressList(0)
        Dim n As Integer
        For n = 0 To UBound(ipHostInfo.AddressList)
            If ipHostInfo.AddressList(n).AddressFamily = AddrFamily Then
                GetIPv4_6 = ipHostInfo.AddressList(n)
                Exit For
            End If
        Next

    End Function

    ''' <summary>
    ''' The added class style disables the window's close command, leaving Exit as the way out.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim params As CreateParams = MyBase.CreateParams
            params.ClassStyle = params.ClassStyle Or &H200 'CS_NOCLOSE
            Return params
        End Get
    End Property

    ''' <summary>
    ''' One-shot: disables itself and, when gStartMinimized is set, hides the window again 500 ms
    ''' after load.
    ''' </summary>
    Private Sub gStartupTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gStartupTimer.Tick
        gStartupTimer.Enabled = False

        If gStartMinimized Then Me.Hide()

    End Sub

    ''' <summary>
    ''' One-shot: reconnects only when gAutoConnect is set; UpdateStatusLocal re-arms it after each
    ''' "Not Connected".
    ''' </summary>
    Private Sub TimerConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerConnect.Tick
        TimerConnect.Enabled = False

        If gAutoConnect Then Connect()

    End Sub

    ''' <summary>
    ''' Polls every 200 ms after SpeakTextLocal, stopping and sending SpeakDone once speech ends, or
    ''' on the first tick when muted. The timer is disabled before SpeakDone, so a failing call is
    ''' not retried.
    ''' </summary>
    Private Sub TmrCheckSpeaking_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TmrCheckSpeaking.Tick
        Try
            If gAudioMute Then
                TmrCheckSpeaking.Enabled = False
                gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
            Else

                If Not gsapi.IsSpeaking Then
                    TmrCheckSpeaking.Enabled = False
                    gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same polling for server wave files, reporting completion with SpeakDone; the muted branch
    ''' ends the wait early if mute is switched on while a wave plays.
    ''' </summary>
    Private Sub gWavePlayerTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gWavePlayerTimer.Tick
        Try
            If gAudioMute Then
                gWavePlayerTimer.Enabled = False
                gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
            Else
                If Not gWavePlayer.IsPlaying Then
                    gWavePlayerTimer.Enabled = False

                    gSpeakHost.SpeakDone(gLocalHostName, gInstanceName)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ConfigChangeTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ConfigChangeTimer.Tick
        'put sapi settings that change during runtime in here
    End Sub

    ''' <summary>
    ''' The designer setup must run before Form1_Load touches any controls.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Runs each minute; an exception from the check is ignored and does not cause a disconnect.
    ''' </summary>
    Private Sub gValidConnectionTimer_Tick(sender As Object, e As EventArgs) Handles gValidConnectionTimer.Tick
        'test if connection is valid if we think it is, if not disconnect so the reconnect timer can work

        If ConnectionStatus = connection_modes.MODE_CONNECTED Then
            Try
                If gSpeakHost.IsHostConnected(gLocalHostName, gInstanceName) = False Then
                    'we think we are connected but we are not. disconnect now
                    WriteLog("We think we are connected but HomeSeer has no record of us, so we will now re-connect")
                    DisconnectNow()
                End If
            Catch ex As Exception

            End Try

        End If

    End Sub

    Public Enum connection_modes
        MODE_NOT_CONNECTED = 0
        MODE_CONNECTED = 1

    End Enum

End Class
