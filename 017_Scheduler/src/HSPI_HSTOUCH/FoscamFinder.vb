Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Net
Imports System.Threading
Imports Newtonsoft.Json
Imports Scheduler.HSPI_HSTOUCH.camview

Namespace HSPI_HSTOUCH

    ''' <summary>
    ''' The network cameras of the touch server (MJPEG cameras with pan/tilt), keyed by their MAC
    ''' address: the list the pages and the touch clients show, their image, stream and pan
    ''' addresses, and video recording into html\captures (a .mp4 with a .json description and a
    ''' .jpg preview). The cameras are kept in the "Cameras" section of hspi_HSTouch.ini as
    ''' camera_&lt;MAC&gt; = name|address|port|model|pan|picture|rtsp (model LOWDEF or HIDEF, pan True/False,
    ''' picture "mjpeg" to take pictures from the stream, rtsp an RTSP address for ffmpeg stills);
    ''' their user and password are user_&lt;MAC&gt; and pass_&lt;MAC&gt; there. While the finder
    ''' runs (init) the list is read again every minute and each camera is checked for an answer.
    ''' </summary>
    <System.Reflection.Obfuscation(Exclude:=True, ApplyToMembers:=True)>
    Public Class FoscamFinder

        Public Enum PanCommand As Integer
            PAN_RIGHT_START = 0
            PAN_RIGHT_STOP = 1
            PAN_LEFT_START = 2
            PAN_LEFT_STOP = 3
            PAN_UP_START = 4
            PAN_UP_STOP = 5
            PAN_DOWN_START = 6
            PAN_DOWN_STOP = 7
        End Enum

        ''' <summary>What a FileDesc describes: a backup or a camera recording.</summary>
        Public Enum FileTypes As Integer
            BACKUP = 0
            VIDEO = 1
        End Enum

        Public Enum BackupTypes As Integer
            DATA = 0
            FULL = 1
        End Enum

        <Serializable()>
        Public Class CamDesc
            Public CamName As String = ""
            Public CamMAC As String = ""
            Public CamIP As String = ""
            Public CamPort As Integer = 80
            Public CamModel As IpCamController.camtype = IpCamController.camtype.FOSCAM_LOWDEF
            Public CamSupportsPanTilt As Boolean
            ''' <summary>The camera answered the last check.</summary>
            Public CamOnline As Boolean
            ''' <summary>Pictures are taken from the camera's MJPEG stream, not its still image address.</summary>
            Public CamHasMJPEGStream As Boolean
            ''' <summary>An RTSP address of the camera (its video), for stills made by ffmpeg.</summary>
            Public CamRTSPURL As String = ""

            Public ReadOnly Property CamUseFFMPEGForSnapshot As Boolean
                Get
                    Return CamRTSPURL <> ""
                End Get
            End Property

            ''' <summary>One picture from the camera's MJPEG stream (size as sent; w and h are not used).</summary>
            Public Function GetMJPEGImage(ByVal name As String, ByVal w As Integer, ByVal h As Integer) As Byte()
                Return GrabFrame(BaseURL(Me), User(Me), Pass(Me), CamModel)
            End Function

            ''' <summary>Writes one picture of the camera's RTSP video to html\snapshots\fileName (ffmpeg).</summary>
            Public Sub CreateSnapshotFileUsingRTSP(ByVal fileName As String)
                Dim dest As String = FixPath(gExePath & "\html\snapshots\" & fileName)
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(dest))
                    Dim psi As New ProcessStartInfo("ffmpeg", "-y -loglevel error -rtsp_transport tcp -i """ & CamRTSPURL & """ -frames:v 1 """ & dest & """")
                    psi.UseShellExecute = False
                    psi.CreateNoWindow = True
                    Using p As Process = Process.Start(psi)
                        If Not p.WaitForExit(20000) Then p.Kill()
                    End Using
                Catch ex As Exception
                    WriteMon("HSTouch Server", "Cannot take a picture of camera " & CamName & " (ffmpeg): " & ex.Message, "", 0, "BravoBex", 0, True)
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Reads the MJPEG stream of a camera until the first complete picture (at most 10 seconds);
        ''' Nothing when none came.
        ''' </summary>
        Friend Shared Function GrabFrame(ByVal url As String, ByVal user As String, ByVal pass As String, ByVal kind As IpCamController.camtype) As Byte()
            If String.IsNullOrEmpty(url) Then Return Nothing
            Dim ctl As New IpCamController(url, user, pass, kind)
            Try
                Dim client As String = "grab-" & Guid.NewGuid.ToString("N")
                ctl.ImageIsReady(client)
                If Not ctl.StartProcessing() Then Return Nothing
                Dim until As Date = Date.Now.AddSeconds(10)
                While Date.Now < until
                    If ctl.ImageIsReady(client) Then
                        Dim b() As Byte = ctl.GetImageBytes(client)
                        If b IsNot Nothing AndAlso b.Length > 0 Then Return b
                    End If
                    If Not ctl.Running Then Exit While
                    Thread.Sleep(50)
                End While
            Catch ex As Exception
            Finally
                ctl.StopProcessing()
            End Try
            Return Nothing
        End Function

        ''' <summary>One camera as offered to the "Record From a Camera" event action.</summary>
        Public Class camlistitem
            Public name As String = ""
            Public mac As String = ""
        End Class

        ''' <summary>
        ''' The .json description stored beside a backup (.zip) or a camera recording (.mp4); a
        ''' file is only listed while the file it names exists.
        ''' </summary>
        Public Class FileDesc
            Public Filename As String = ""
            Public FileType As FileTypes
            Public FileSize As Integer
            Public md5sum As String = ""
            Public LicenseID As String = ""
            Public BackupDate As Date
            Public BackupType As BackupTypes
            Public StartTime As Date
            Public DurationSeconds As Integer
            Public CameraName As String = ""
            Public CameraMac As String = ""
            Public EventName As String = ""
        End Class

        Friend Const INI_FILE As String = "hspi_HSTouch.ini"
        Friend Const INI_SECTION As String = "Cameras"

        ''' <summary>The cameras by MAC address, values CamDesc.</summary>
        Public CamList As Hashtable = Hashtable.Synchronized(New Hashtable(StringComparer.OrdinalIgnoreCase))

        Private mTimer As Timer
        Private mRunning As Boolean

        Public Sub New()
            LoadCameras()
        End Sub

        Public ReadOnly Property Running As Boolean
            Get
                Return mRunning
            End Get
        End Property

        ''' <summary>Starts looking after the cameras: the list is refreshed and checked every minute.</summary>
        Public Sub init()
            If mRunning Then Exit Sub
            mRunning = True
            mTimer = New Timer(AddressOf TimerProc, Nothing, 0, 60000)
        End Sub

        Public Sub Shutdown()
            mRunning = False
            Try
                If mTimer IsNot Nothing Then mTimer.Dispose()
            Catch ex As Exception
            End Try
            mTimer = Nothing
        End Sub

        Private mChecking As Integer
        Private Sub TimerProc(state As Object)
            If Interlocked.Exchange(mChecking, 1) = 1 Then Exit Sub
            Try
                LoadCameras()
                For Each c As CamDesc In Snapshot()
                    If Not mRunning Then Exit For
                    c.CamOnline = Probe(c)
                Next
            Catch ex As Exception
            Finally
                Interlocked.Exchange(mChecking, 0)
            End Try
        End Sub

        Private Function Snapshot() As List(Of CamDesc)
            Dim l As New List(Of CamDesc)
            SyncLock CamList.SyncRoot
                For Each de As DictionaryEntry In CamList
                    l.Add(CType(de.Value, CamDesc))
                Next
            End SyncLock
            Return l
        End Function

        Private Shared Function Probe(c As CamDesc) As Boolean
            Try
                Using tc As New Sockets.TcpClient
                    Dim ar As IAsyncResult = tc.BeginConnect(c.CamIP, c.CamPort, Nothing, Nothing)
                    If Not ar.AsyncWaitHandle.WaitOne(3000) Then Return False
                    tc.EndConnect(ar)
                    Return True
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Reads the camera list again from hspi_HSTouch.ini, keeping what is known of each camera.</summary>
        Public Sub LoadCameras()
            Dim sect As Dictionary(Of String, String) = ManualCamera.ReadIniSection(INI_FILE, INI_SECTION)
            Dim seen As New List(Of String)
            For Each kv As KeyValuePair(Of String, String) In sect
                If Not kv.Key.StartsWith("camera_", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim mac As String = kv.Key.Substring(7).Trim
                Dim f() As String = Split(kv.Value, "|")
                If mac = "" OrElse f.Length < 2 OrElse f(1).Trim = "" Then Continue For
                seen.Add(mac)
                Dim c As CamDesc
                SyncLock CamList.SyncRoot
                    c = CType(CamList(mac), CamDesc)
                    If c Is Nothing Then
                        c = New CamDesc
                        c.CamMAC = mac
                        CamList(mac) = c
                    End If
                End SyncLock
                c.CamName = If(f(0).Trim = "", mac, f(0).Trim)
                c.CamIP = f(1).Trim
                Dim port As Integer = 80
                If f.Length > 2 AndAlso Integer.TryParse(f(2).Trim, port) AndAlso port > 0 Then c.CamPort = port Else c.CamPort = 80
                If f.Length > 3 AndAlso f(3).Trim.ToUpper.Contains("HI") Then
                    c.CamModel = IpCamController.camtype.FOSCAM_HIDEF
                Else
                    c.CamModel = IpCamController.camtype.FOSCAM_LOWDEF
                End If
                c.CamSupportsPanTilt = (f.Length > 4 AndAlso f(4).Trim.ToLower = "true")
                c.CamHasMJPEGStream = (f.Length > 5 AndAlso f(5).Trim.ToLower = "mjpeg")
                c.CamRTSPURL = If(f.Length > 6, f(6).Trim, "")
            Next
            SyncLock CamList.SyncRoot
                Dim gone As New List(Of String)
                For Each de As DictionaryEntry In CamList
                    If Not seen.Contains(CStr(de.Key), StringComparer.OrdinalIgnoreCase) Then gone.Add(CStr(de.Key))
                Next
                For Each k As String In gone
                    CamList.Remove(k)
                Next
            End SyncLock
        End Sub

        Public Function GetCamera(ByVal mac As String) As CamDesc
            If mac Is Nothing Then Return Nothing
            Return CType(CamList(mac), CamDesc)
        End Function

        ''' <summary>The name of the camera with this MAC address, "" when there is none.</summary>
        Public Function CameraName(ByVal mac As String) As String
            Dim c As CamDesc = GetCamera(mac)
            If c Is Nothing Then Return ""
            Return c.CamName
        End Function

        Public Function CamLisForRecording() As List(Of camlistitem)
            Dim l As New List(Of camlistitem)
            For Each c As CamDesc In Snapshot()
                l.Add(New camlistitem With {.name = c.CamName, .mac = c.CamMAC})
            Next
            l.Sort(Function(a, b) String.Compare(a.name, b.name, StringComparison.OrdinalIgnoreCase))
            Return l
        End Function

        Friend Shared Function User(c As CamDesc) As String
            Dim u As String = GetSettingWithFile("", INI_SECTION, "user_" & c.CamMAC, "", INI_FILE)
            If u = "" Then u = GetSettingWithFile("", INI_SECTION, "user_" & c.CamName, "", INI_FILE)
            Return u
        End Function

        Friend Shared Function Pass(c As CamDesc) As String
            Dim p As String = GetSettingWithFile("", INI_SECTION, "pass_" & c.CamMAC, "", INI_FILE)
            If p = "" Then p = GetSettingWithFile("", INI_SECTION, "pass_" & c.CamName, "", INI_FILE)
            Return p
        End Function

        Friend Shared Function BaseURL(c As CamDesc) As String
            Return "http://" & c.CamIP & ":" & c.CamPort.ToString & "/"
        End Function

        ''' <summary>The address of a still image from the camera, with its user and password.</summary>
        Public Function GetURL(ByVal cam As CamDesc) As String
            If cam Is Nothing Then Return ""
            Dim u As String = Uri.EscapeDataString(User(cam)), p As String = Uri.EscapeDataString(Pass(cam))
            If cam.CamModel = IpCamController.camtype.FOSCAM_HIDEF Then
                Return BaseURL(cam) & "cgi-bin/CGIProxy.fcgi?cmd=snapPicture2&usr=" & u & "&pwd=" & p
            End If
            Return BaseURL(cam) & "snapshot.cgi?user=" & u & "&pwd=" & p
        End Function

        ''' <summary>
        ''' The address that starts or stops a pan of the camera (by MAC, else by name), with the
        ''' same pan commands the camera view sends; full adds the user and password. "" when the
        ''' camera is unknown or cannot pan.
        ''' </summary>
        Public Function GetURLPan(ByVal name As String, ByVal cmd As PanCommand, ByVal full As Boolean, Optional ByVal mac As String = "") As String
            Dim c As CamDesc = GetCamera(mac)
            If c Is Nothing Then
                For Each x As CamDesc In Snapshot()
                    If String.Equals(x.CamName, name, StringComparison.OrdinalIgnoreCase) Then c = x : Exit For
                Next
            End If
            If c Is Nothing OrElse Not c.CamSupportsPanTilt Then Return ""
            Dim code As String
            If c.CamModel = IpCamController.camtype.FOSCAM_HIDEF Then
                Select Case cmd
                    Case PanCommand.PAN_RIGHT_START : code = "ptzMoveRight"
                    Case PanCommand.PAN_LEFT_START : code = "ptzMoveLeft"
                    Case PanCommand.PAN_UP_START : code = "ptzMoveUp"
                    Case PanCommand.PAN_DOWN_START : code = "ptzMoveDown"
                    Case Else : code = "ptzStopRun"
                End Select
                Dim s As String = BaseURL(c) & "cgi-bin/CGIProxy.fcgi?cmd=" & code
                If full Then s &= "&usr=" & Uri.EscapeDataString(User(c)) & "&pwd=" & Uri.EscapeDataString(Pass(c))
                Return s
            End If
            Select Case cmd
                Case PanCommand.PAN_UP_START : code = "0"
                Case PanCommand.PAN_UP_STOP : code = "1"
                Case PanCommand.PAN_DOWN_START : code = "2"
                Case PanCommand.PAN_DOWN_STOP : code = "3"
                Case PanCommand.PAN_RIGHT_START : code = "4"
                Case PanCommand.PAN_RIGHT_STOP : code = "5"
                Case PanCommand.PAN_LEFT_START : code = "6"
                Case Else : code = "7"
            End Select
            Dim lo As String = BaseURL(c) & "decoder_control.cgi?command=" & code
            If full Then lo &= "&user=" & Uri.EscapeDataString(User(c)) & "&pwd=" & Uri.EscapeDataString(Pass(c))
            Return lo
        End Function

        ''' <summary>
        ''' Records the camera with this MAC address for seconds seconds on a thread of its own: the
        ''' MJPEG frames go into html\captures as &lt;camera&gt;_&lt;time&gt;.mp4 (made by ffmpeg), with the
        ''' first frame as .jpg and a FileDesc .json naming the recording and the event.
        ''' </summary>
        Public Sub StartVideoCapture(ByVal mac As String, ByVal seconds As Integer, ByVal evname As String)
            Dim c As CamDesc = GetCamera(mac)
            If c Is Nothing Then
                WriteMon("HSTouch Server", "Cannot record, no camera with address " & mac, "", 0, "BravoBex", 0, True)
                Exit Sub
            End If
            If seconds < 1 Then seconds = 10
            Dim t As New Thread(Sub() CaptureProc(c, seconds, evname))
            t.IsBackground = True
            t.Name = "Camera recording " & c.CamName
            t.Start()
        End Sub

        Private Sub CaptureProc(c As CamDesc, seconds As Integer, evname As String)
            Dim dir As String = FixPath(gExePath & "\html\captures\")
            Dim start As Date = Date.Now
            Dim baseName As String = MakeFileName(c.CamName) & "_" & start.ToString("yyyyMMdd_HHmmss")
            Dim work As String = Path.Combine(Path.GetTempPath(), "capture_" & Guid.NewGuid.ToString("N"))
            Dim ctl As IpCamController = Nothing
            Dim frames As Integer = 0
            Try
                Directory.CreateDirectory(dir)
                Directory.CreateDirectory(work)
                ctl = New IpCamController(BaseURL(c), User(c), Pass(c), c.CamModel)
                If Not ctl.StartProcessing() Then
                    WriteMon("HSTouch Server", "Cannot record camera " & c.CamName & ", the camera did not send its stream.", "", 0, "BravoBex", 0, True)
                    Exit Sub
                End If
                Dim fps As Integer = gFrameRate
                If fps < 1 OrElse fps > 30 Then fps = 10
                Dim client As String = "recorder-" & baseName
                ctl.ImageIsReady(client)
                Dim stopAt As Date = start.AddSeconds(seconds)
                Dim lastFrame() As Byte = Nothing
                While Date.Now < stopAt AndAlso Not gStartShutdown
                    Dim b() As Byte = ctl.GetImageBytes(client)
                    If b IsNot Nothing AndAlso b.Length > 0 Then
                        lastFrame = b
                    End If
                    If lastFrame IsNot Nothing Then
                        File.WriteAllBytes(Path.Combine(work, "f" & frames.ToString("D6") & ".jpg"), lastFrame)
                        If frames = 0 Then File.WriteAllBytes(Path.Combine(dir, baseName & ".jpg"), lastFrame)
                        frames += 1
                    End If
                    Thread.Sleep(1000 \ fps)
                End While
                ctl.StopProcessing()
                If frames = 0 Then
                    WriteMon("HSTouch Server", "Recording of camera " & c.CamName & " got no pictures.", "", 0, "BravoBex", 0, True)
                    Exit Sub
                End If
                Dim mp4 As String = Path.Combine(dir, baseName & ".mp4")
                Dim psi As New ProcessStartInfo("ffmpeg", "-y -loglevel error -framerate " & fps.ToString & " -i """ & Path.Combine(work, "f%06d.jpg") & """ -pix_fmt yuv420p -vf ""scale=trunc(iw/2)*2:trunc(ih/2)*2"" """ & mp4 & """")
                psi.UseShellExecute = False
                psi.CreateNoWindow = True
                Try
                    Using p As Process = Process.Start(psi)
                        If Not p.WaitForExit(300000) Then p.Kill()
                    End Using
                Catch ex As Exception
                    WriteMon("HSTouch Server", "Cannot make the video of camera " & c.CamName & " (ffmpeg): " & ex.Message, "", 0, "BravoBex", 0, True)
                End Try
                If Not File.Exists(mp4) Then Exit Sub
                Dim fd As New FileDesc
                fd.Filename = baseName & ".mp4"
                fd.FileType = FileTypes.VIDEO
                fd.FileSize = CInt(Math.Min(Integer.MaxValue, New FileInfo(mp4).Length))
                fd.StartTime = start
                fd.DurationSeconds = seconds
                fd.CameraName = c.CamName
                fd.CameraMac = c.CamMAC
                fd.EventName = If(evname, "")
                File.WriteAllText(Path.Combine(dir, baseName & ".json"), JsonConvert.SerializeObject(fd))
                WriteMon("HSTouch Server", "Recorded " & seconds.ToString & " seconds of camera " & c.CamName & " to " & fd.Filename, "", 0, "BravoBex", 0, True)
            Catch ex As Exception
                WriteMon("HSTouch Server", "Error recording camera " & c.CamName & ": " & ex.Message, "", 0, "BravoBex", 0, True)
            Finally
                Try
                    If ctl IsNot Nothing Then ctl.StopProcessing()
                Catch ex As Exception
                End Try
                Try
                    If Directory.Exists(work) Then Directory.Delete(work, True)
                Catch ex As Exception
                End Try
            End Try
        End Sub

        Private Shared Function MakeFileName(s As String) As String
            If String.IsNullOrEmpty(s) Then Return "camera"
            For Each ch As Char In Path.GetInvalidFileNameChars()
                s = s.Replace(ch, "_"c)
            Next
            Return s.Replace(" "c, "_"c)
        End Function

    End Class

End Namespace
